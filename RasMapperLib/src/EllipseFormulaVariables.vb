''' <summary>
''' Parameters of an ellipse stored as Single. Its centre is (DX, DY) and RX, RY are its semi-axes.
''' A to F are the coefficients of the general conic form.
''' </summary>
Public Class EllipseFormulaVariables
    ''' <summary>
    ''' Horizontal Translation (X0)
    ''' </summary>
    Public DX As Single

    ''' <summary>
    ''' Vertical Translation (Y0)
    ''' </summary>
    Public DY As Single

    ''' <summary>
    ''' Horizontal Semi Axis in units identical to those used by the underlying projection system.
    ''' </summary>
    Public RX As Single

    ''' <summary>
    ''' Vertical Semi Axis in units identical to those used by the underlying projection system.
    ''' </summary>
    Public RY As Single

    ''' <summary>
    ''' The following constants originate in the form of the ellipse:
    ''' ax^2 + bxy + cy^2 + dx + ey + f = 0
    ''' </summary>
    Public A, B, C, D, E, F As Single
End Class
