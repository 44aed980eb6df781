Public Interface IPoints
    Function PointMCount() As Integer
    Function PointM(ByVal index As Integer) As PointM
    ''' <summary>
    ''' make sure you know what index you are looking for. 0 based index and assumes that a point exists
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FirstPointM() As PointM

    ''' <summary>
    ''' Like FirstPointM, this assumes at least one point exists. Check PointMCount first when a
    ''' feature may be empty.
    ''' </summary>
    Function LastPointM() As PointM
End Interface
