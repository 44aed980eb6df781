' Loads a triangle mesh from a text file into one TIN feature and computes that TIN's extent;
' construction does the loading, from either a filename or a saved XML element. Lines starting
' with ND give nodes and lines starting with E3T give triangles. LoadFile reads the file twice:
' once to count the lines so the arrays can be sized, then again to fill them. ImportFeatures then
' adds the finished TIN to a layer.
Imports System.IO

Public Class Source3dm
    Implements ISource


    Private _filename As String
    Private _extent As Extent
    ''' <summary>
    ''' Mesh built by LoadFile, which only assigns it when the file exists; ImportFeatures hands
    ''' this same object to the layer.
    ''' </summary>
    Private _TIN As TIN

#Region "Construction and destruction"
    Public Sub New(ByVal filename As String)
        _filename = filename
        LoadFile()
    End Sub
    ''' <summary>
    ''' Only the filename is persisted, so restoring from a saved element reads the mesh file again.
    ''' </summary>
    Public Sub New(ByVal sourceElement As System.Xml.XmlElement)
        XMLLoad(sourceElement)
        LoadFile()
    End Sub
#End Region 'Construction and destruction

#Region "Properties"
    Public ReadOnly Property Filename() As String
        Get
            Return _filename
        End Get
    End Property
#End Region 'Properties

#Region "Class Methods"
    Public Function Name() As String Implements ISource.Name
        Return "3dm"
    End Function
    Public Function Description() As String Implements ISource.Description
        Return Name() + " [" + _filename + "]"
    End Function

    Public Function Extent() As Extent Implements ISource.Extent
        Return _extent
    End Function

    Public Sub XMLLoad(ByVal sourceElement As System.Xml.XmlElement) Implements ISource.XMLLoad
        _filename = utilXML.StringAttribute(sourceElement, "Filename")
    End Sub
    Public Function XMLSaveSource() As Boolean Implements ISource.XMLSaveSource
        ' A source with an empty filename is not saved, since XMLLoad could restore nothing from
        ' it.
        Return Not (_filename = "")
    End Function
    Public Sub XMLSave(ByVal sourceElement As System.Xml.XmlElement) Implements ISource.XMLSave
        sourceElement.SetAttribute("Filename", _filename)
    End Sub

    ''' <summary>
    ''' The first pass only counts lines, so the arrays can be allocated at their exact size before
    ''' the second pass fills them by running index.
    ''' </summary>
    Private Sub LoadFile()
        If IO.File.Exists(_filename) Then
            Dim maxPointNumber As Integer
            Dim reader As IO.StreamReader = New IO.StreamReader(_filename)
            Dim points As Point() = Nothing
            Dim triangles As TinHelpers.TriangleStruct() = Nothing


            ' Count node and element numbers
            maxPointNumber = 0
            Dim maxTriNumber As Integer = 0
            While Not reader.EndOfStream
                Dim line As String
                line = reader.ReadLine()
                ' Lines are classified only by their leading characters; any line matching neither
                ' prefix is skipped in both passes.
                If Left(line, 3) = "E3T" Then
                    maxTriNumber = maxTriNumber + 1
                ElseIf Left(line, 2) = "ND" Then
                    maxPointNumber = maxPointNumber + 1
                End If
            End While
            If maxTriNumber > 0 Then ReDim triangles(maxTriNumber - 1)
            If maxPointNumber > 0 Then ReDim points(maxPointNumber - 1)

            ' Read the nodes and elements
            maxTriNumber = 0
            maxPointNumber = 0
            ' Rewinds to the start of the file so the second pass sees the same lines that were
            ' counted.
            reader.BaseStream.Position = 0
            While Not reader.EndOfStream
                Dim line As String
                line = reader.ReadLine()
                If Left(line, 3) = "E3T" Then
                    Dim fields() As String
                    fields = utilForm.StripExtraSpaces(line).Split(" ")
                    ' Fields 2 to 4 are 1-based node numbers made 0-based. For example "E3T 1 4 5
                    ' 6 1" references points 3, 4 and 5. Field 1, the element number, is ignored.
                    triangles(maxTriNumber).AssignPoints(CDbl(fields(2)) - 1, CDbl(fields(3)) - 1, CDbl(fields(4)) - 1)
                    maxTriNumber = maxTriNumber + 1
                ElseIf Left(line, 2) = "ND" Then
                    Dim fields() As String
                    fields = utilForm.StripExtraSpaces(line).Split(" ")
                    ' Field 1, the node number, is ignored, so points sit in file order; for
                    ' example "ND 7 100.0 200.0 5.0" becomes point (100, 200, 5) at the next free
                    ' index. Triangle indices therefore match only when nodes are listed
                    ' consecutively from 1.
                    points(maxPointNumber) = New Point(CDbl(fields(2)), CDbl(fields(3)), CDbl(fields(4)))
                    maxPointNumber = maxPointNumber + 1
                End If
            End While
            reader.Close()
            _TIN = New TIN(points, triangles)
            _extent = New Extent(DirectCast(_TIN, Feature))
        End If
    End Sub

    Public Function ImportFeatures(ByVal layer As FeatureLayer, ByVal sourceID As Integer) As Integer Implements ISource.ImportFeatures
        Dim groupMappingID As Integer = -1
        layer.AddFeature(_TIN)
        ' Always reports one feature, because the whole mesh is added as a single TIN.
        Return 1
    End Function

#End Region    ' Class methods

End Class
