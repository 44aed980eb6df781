' Reads and writes a triangulated mesh in a plain-text grid format as a single Tin feature. It
' also keeps result child layers that point at fort63.h5 and fort64.h5 beside the source file.
' Loading parses the file into points and triangles, and saving writes the one Tin back in the
' same layout with one-based numbering. Child layers come from XML when it holds them, otherwise
' defaults are added, and SaveResultChildren attaches a water-surface and velocity pair for a
' result. A change that leaves more than one feature throws.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class SMSFeatureLayer
    Inherits TinFeatureLayer

    Public Sub New()
        MyBase.New("SMS Feature Layer")
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' Only this constructor adds the default result children; the XML path adds its own when they
    ''' are missing.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal filename As String)
        MyBase.New(name, filename)
        AddWSELChild()
        AddVelChild()
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAutoNameColumn()
    End Sub

    ''' <summary>
    ''' Saved result nodes are matched by file name alone and rebuilt with a path in the source
    ''' file's folder, so the links follow the source file. If either the WSEL or the velocity entry
    ''' is absent, a default child is added, so each is present at least once.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(ByVal xmlEl As XmlElement)
        Dim layerNodes = xmlEl.SelectNodes("Layer")
        Dim wselAdded As Boolean = False
        Dim velAdded As Boolean = False
        For Each nd As XmlElement In layerNodes
            If String.Equals(Layer.GetTypeNameFromXML(nd), "SMSResultLayer", StringComparison.CurrentCultureIgnoreCase) Then
                Dim relFilename As String = Layer.GetRelativeFilenameFromXML(nd)
                If String.Equals(Path.GetFileName(relFilename), "fort63.h5", StringComparison.CurrentCultureIgnoreCase) Then
                    Dim smsWSELLayer As New SMSResultLayer(Me, Path.Combine(Path.GetDirectoryName(SourceFilename), "fort63.h5"))
                    smsWSELLayer.XMLLoad(nd)
                    Nodes.Add(smsWSELLayer)
                    wselAdded = True
                ElseIf String.Equals(Path.GetFileName(relFilename), "fort64.h5", StringComparison.CurrentCultureIgnoreCase) Then
                    Dim smsVELLayer As New SMSResultLayer(Me, Path.Combine(Path.GetDirectoryName(SourceFilename), "fort64.h5"))
                    smsVELLayer.XMLLoad(nd)
                    Nodes.Add(smsVELLayer)
                    velAdded = True
                End If
            End If
        Next nd
        If Not wselAdded Then
            AddWSELChild()
        End If
        If Not velAdded Then
            AddVelChild()
        End If
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        ' The base handler is not called. Any change that leaves two or more features throws,
        ' which limits the layer to one Tin.
        If FeatureCount() > 1 Then
            Throw New NotImplementedException("Only one feature allowed per SMS layer at this time.")
        End If
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' A missing or empty source leaves the table empty without setting ErrorMessage.
        If Not String.IsNullOrEmpty(SourceFilename) AndAlso File.Exists(SourceFilename) Then
            ImportSMSMeshDefinition()
        End If
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As System.Drawing.Graphics)
        MyBase.PlotLayer(plot, g)
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        Return ExportAsSMSMeshDefinition()
    End Function

    Public Function ExportAsSMSMeshDefinition() As Boolean
        Dim filename As String = SourceFilename
        If FeatureCount() = 0 Then Return False
        If FeatureCount() > 1 Then Return False
        Dim meshTin As Tin = Me.Tin(0)
        Dim nPts As Integer = meshTin.PointMCount()
        Dim nTris As Integer = meshTin.TriangleCount()
        If File.Exists(filename) Then File.Delete(filename)
        Dim sb As New StringBuilder()
        sb.AppendLine(GetFeatureName(0))
        sb.AppendLine(nTris.ToString() & vbTab & nPts.ToString())
        For i As Integer = 0 To nPts - 1
            Dim pm As PointM = meshTin.PointM(i)
            ' Invariant culture keeps "." as the decimal mark, which ImportSMSMeshDefinition
            ' expects when it parses with the same culture.
            sb.AppendLine(vbTab & vbTab & (i + 1).ToString() & " " & pm.X.ToString(CultureInfo.InvariantCulture) & " " & pm.Y.ToString(CultureInfo.InvariantCulture) & vbTab & pm.Z.ToString(CultureInfo.InvariantCulture))
        Next
        For i As Integer = 0 To nTris - 1
            Dim tri As TinHelpers.TriangleStruct = meshTin.Triangle(i)
            sb.AppendLine(vbTab & (i + 1).ToString() & vbTab & "3" & vbTab & (tri.p0 + 1).ToString() & vbTab & (tri.p1 + 1).ToString() & vbTab & (tri.p2 + 1).ToString())
        Next
        File.WriteAllText(filename, sb.ToString())
        Return True
    End Function

    Public Function SaveResultChildren(correspondingResult As RASResults, meshIdx As Integer) As Boolean
        ' The water-surface and velocity children receive the same new GUID string.
        Dim resultGuid = Guid.NewGuid.ToString()
        Nodes.Add(SMSResultLayer.CreateWaterSurfaceLayer(Me, correspondingResult, meshIdx, resultGuid))
        Nodes.Add(SMSResultLayer.CreateVelocityLayer(Me, correspondingResult, meshIdx, resultGuid))
        Return True
    End Function

    ''' <summary>
    ''' Every failure sets ErrorMessage and returns before AddFeature, so a partly parsed file adds
    ''' nothing.
    ''' </summary>
    Public Sub ImportSMSMeshDefinition()
        If Not File.Exists(SourceFilename) Then
            ErrorMessage = "Source file " & SourceFilename.InSingleQuotes & " does not exist."
            Return
        End If
        Dim lines = File.ReadAllLines(SourceFilename)
        ' Six lines is the smallest valid file: the name, the header, three points and one
        ' triangle.
        If lines.Count < 6 Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        Dim meshName As String = lines(0) ' In SMS it's recommended to be "Grid Import"
        Dim nPts As Integer = 0
        Dim nTris As Integer = 0
        Dim header = lines(1)
        Dim headerTokens = header.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If headerTokens.Length <> 2 Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If
        ' The header lists triangles first, then points, in the same order the exporter writes
        ' them.
        If Not Integer.TryParse(headerTokens(0), nTris) Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If
        If Not Integer.TryParse(headerTokens(1), nPts) Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If
        ' The 2L literal makes the sum Long, so large counts cannot overflow Integer. For example,
        ' 4 points and 2 triangles need at least 8 lines, and any extra trailing lines are
        ' ignored.
        If lines.Length < 2L + nPts + nTris Then
            ErrorMessage = "Malformed SMS Grid File"
            Return
        End If

        Dim pointMs As New PointMs()
        For i = 2 To 2 + nPts - 1
            Dim line = lines(i)
            Dim lineTokens As String() = line.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
            ' Each point line has exactly four tokens. The first is the point number, which is
            ' skipped, so points are taken in file order.
            If lineTokens.Length <> 4 Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            Dim x As Single, y As Single, z As Single
            If Not Single.TryParse(lineTokens(1), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, x) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Single.TryParse(lineTokens(2), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, y) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Single.TryParse(lineTokens(3), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, z) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            pointMs.Add(New PointM(x, y, z))
        Next
        Dim tris As New List(Of TinHelpers.TriangleStruct)
        For i = 2 + nPts To 2 + nPts + nTris - 1
            Dim line = lines(i)
            Dim lineTokens As String() = line.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
            ' Each triangle line has five tokens. The element number and the vertex count in the
            ' first two tokens are not read.
            If lineTokens.Length <> 5 Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            Dim p0 As Integer, p1 As Integer, p2 As Integer
            If Not Integer.TryParse(lineTokens(2), p0) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Integer.TryParse(lineTokens(3), p1) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            If Not Integer.TryParse(lineTokens(4), p2) Then
                ErrorMessage = "Malformed SMS Grid File"
                Return
            End If
            Dim tri As New TinHelpers.TriangleStruct()
            ' File vertex numbers are 1-based and Tin indices are 0-based, so file point 1 becomes
            ' index 0.
            tri.AssignPoints(p0 - 1, p1 - 1, p2 - 1)
            tris.Add(tri)
        Next


        AddFeature(New Tin(pointMs, tris.ToArray))
        SetFeatureName(0, meshName)
    End Sub

    Private Sub AddWSELChild()
        ' The path is resolved against the source file's folder, so SourceFilename must be set
        ' before either helper runs.
        Nodes.Add(New SMSResultLayer(Me, Path.Combine(Path.GetDirectoryName(SourceFilename), "fort63.h5")))
    End Sub

    Private Sub AddVelChild()
        Nodes.Add(New SMSResultLayer(Me, Path.Combine(Path.GetDirectoryName(SourceFilename), "fort64.h5")))
    End Sub

End Class
