' Holds the settings of one RAS plan: its file names, the names of its spatial layers, an output
' directory and the selected profiles and variables. A plan is filled in one of two ways: from a
' results XML file through the filename constructor, or from a RASPlan element through XMLLoad.
' XMLSave writes that element, so XMLSave and XMLLoad must use matching element names. UseExisting
' starts as True and both selection lists start empty.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Plan

    Public Name As String
    Public ShortID As String

    ' RAS Plan file
    Public PlanFilename As String

    ' RAS Geometry file (may be shared by multiple plans)
    Public GeomFilename As String

    ' These are the names of the current spatial layers
    ' contours don't have a geometry file
    Public TerrainName As String
    Public RiverName As String
    Public XSName As String
    Public SAName As String
    Public LeveeName As String
    Public TransitionName As String

    ''' <summary>
    ''' Written as text by XMLSave and parsed back by Boolean.Parse in XMLLoad.
    ''' </summary>
    Public UseExisting As Boolean = True

    Public OutputDirectory As String

    Public ProfilesSelected As New List(Of String)
    Public VariablesSelected As New List(Of String)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads only the plan name and geometry file from the Results element. If loading or reading
    ''' fails, a message box is shown and the other fields stay unset, but the object is still
    ''' created with PlanFilename set.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        PlanFilename = filename
        Try
            Dim doc As XmlDocument = New XmlDocument
            doc.Load(filename)

            ' Get the current plan name
            Dim xmlProject As XmlElement = doc.DocumentElement
            Name = utilXML.StringTextElement(xmlProject, "Results/PlanName")
            GeomFilename = utilXML.StringTextElement(xmlProject, "Results/Geometry")

        Catch ex As Exception
            MessageBox.Show("Error determining plan and geometry name in GARNEMEX-RAS results file: " & filename)
        End Try

    End Sub

    Public Sub XMLSave(ByVal doc As XmlDocument, ByVal Plans As XmlNode)
        Dim xmlRASPlan As XmlNode = doc.CreateElement("RASPlan")
        Plans.AppendChild(xmlRASPlan)

        utilXML.AddTextElement(doc, xmlRASPlan, "Name", Name)
        utilXML.AddTextElement(doc, xmlRASPlan, "PlanFilename", PlanFilename)

        utilXML.AddTextElement(doc, xmlRASPlan, "Terrain", TerrainName)
        utilXML.AddTextElement(doc, xmlRASPlan, "River", RiverName)
        utilXML.AddTextElement(doc, xmlRASPlan, "XS", XSName)
        utilXML.AddTextElement(doc, xmlRASPlan, "SA", SAName)
        ' TransitionName is stored under the element name Surface, and XMLLoad reads it back from
        ' that same name.
        utilXML.AddTextElement(doc, xmlRASPlan, "Surface", TransitionName)

        utilXML.AddTextElement(doc, xmlRASPlan, "UseExisting", UseExisting.ToString)
        utilXML.AddTextElement(doc, xmlRASPlan, "OutputDirectory", OutputDirectory)

        ' Each selection list is flattened into one text buffer by utilForm and split back into a
        ' list in XMLLoad.
        utilXML.AddTextElement(doc, xmlRASPlan, "Profiles", utilForm.StringListToCSBuffer(ProfilesSelected))
        utilXML.AddTextElement(doc, xmlRASPlan, "Variables", utilForm.StringListToCSBuffer(VariablesSelected))

    End Sub

    Public Sub XMLLoad(ByVal xmlRASPlan As XmlNode)
        Name = utilXML.StringTextElement(xmlRASPlan, "Name")

        PlanFilename = utilXML.StringTextElement(xmlRASPlan, "PlanFilename")

        TerrainName = utilXML.StringTextElement(xmlRASPlan, "Terrain")
        RiverName = utilXML.StringTextElement(xmlRASPlan, "River")
        XSName = utilXML.StringTextElement(xmlRASPlan, "XS")
        SAName = utilXML.StringTextElement(xmlRASPlan, "SA")
        TransitionName = utilXML.StringTextElement(xmlRASPlan, "Surface")

        ' Boolean.Parse throws unless the stored text is a Boolean string, such as the one
        ' UseExisting.ToString writes.
        UseExisting = Boolean.Parse(utilXML.StringTextElement(xmlRASPlan, "UseExisting"))
        OutputDirectory = utilXML.StringTextElement(xmlRASPlan, "OutputDirectory")

        ' The lists built by the field initialisers are replaced with new ones built from the
        ' stored buffers.
        ProfilesSelected = utilForm.CSBufferToStringList(utilXML.StringTextElement(xmlRASPlan, "Profiles"))
        VariablesSelected = utilForm.CSBufferToStringList(utilXML.StringTextElement(xmlRASPlan, "Variables"))

    End Sub

End Class
