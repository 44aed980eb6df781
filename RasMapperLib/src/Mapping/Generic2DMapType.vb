' Describes a map layer that draws one arbitrary 2D dataset from a RAS results HDF5 file,
' identified by an output block, the block's location in the file and a dataset path, and saves
' that description to XML or rebuilds it from XML or plain strings. Each constructor passes fixed
' layer settings to MapTypes, then stores the block, location and dataset fields. XMLSave writes
' these as attributes. XMLLoad and LoadFromStrings both rebuild an instance through the
' six-argument constructor. A round trip therefore keeps the block, location, dataset, min/max
' flag, virtual dataset and profile flag.
Imports System.Xml
Namespace Mapping
    ''' <summary>
    ''' Debugger views show only the dataset path, because instances built by the first two
    ''' constructors all share the same XML name.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("({HDF5Dataset})")>
    Public Class Generic2DMapType
        Inherits MapTypes
        Public Const sXMLName As String = "Generic2D"

        Public HDF5Dataset As String
        Public VirtualHDF5Dataset As String
        Public OutputBlock As String
        Public OutputBlockLoc As OutputBlockLocation
        Private _units As String

        ''' <summary>
        ''' These are the text forms of the block locations as written to XML, and
        ''' OutputBlockLocationStrToEnum is their exact inverse. A new location must go in both:
        ''' otherwise XMLSave throws KeyNotFoundException for it, and loading reads it back as
        ''' UnsteadyTimeSeries.
        ''' </summary>
        Public Shared OutputBlockLocationToStr As New Dictionary(Of OutputBlockLocation, String) From {
            {OutputBlockLocation.UnsteadyTimeSeries, "Unsteady Time Series"},
            {OutputBlockLocation.SummaryOutput, "Summary Output"}
            }
        Public Shared OutputBlockLocationStrToEnum As New Dictionary(Of String, OutputBlockLocation) From {
                {"Unsteady Time Series", OutputBlockLocation.UnsteadyTimeSeries},
                {"Summary Output", OutputBlockLocation.SummaryOutput}
                }
#Region "Ctors"
        ''' <summary>
        ''' Both the long name and the layer name take overrideName. Only this constructor stores
        ''' units in _units.
        ''' </summary>
        Public Sub New(outputBlock As String, outputBlockLocation As OutputBlockLocation, h5Dataset As String, overrideName As String, useDatasetMinMax As Boolean, units As String, Optional virtualH5Dset As String = "", Optional needsProfile As Boolean = True)
            MyBase.New(sXMLName, overrideName, overrideName, "A general map-type for 2D-only datasets", needsProfile, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Velocity, {0, 1}, useDatasetMinMax, True)
            Me.OutputBlock = outputBlock
            Me.OutputBlockLoc = outputBlockLocation
            Me.HDF5Dataset = h5Dataset
            Me._units = units
            VirtualHDF5Dataset = virtualH5Dset
        End Sub
        ''' <summary>
        ''' Both loaders call this constructor. The layer name becomes the dataset path, the long
        ''' name is fixed as "Generic 2D Map", and _units stays unset because units are not written
        ''' by XMLSave.
        ''' </summary>
        Public Sub New(outputBlock As String, outputBlockLocation As OutputBlockLocation, h5Dataset As String, useDatasetMinMax As Boolean, virtualH5Dset As String, needsProfile As Boolean)
            MyBase.New(sXMLName, "Generic 2D Map", h5Dataset, "A general map-type for 2D-only datasets", needsProfile, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Velocity, {0, 1}, useDatasetMinMax, True)
            Me.OutputBlock = outputBlock
            Me.OutputBlockLoc = outputBlockLocation
            Me.HDF5Dataset = h5Dataset
            VirtualHDF5Dataset = virtualH5Dset
        End Sub
        ''' <summary>
        ''' Lets a caller supply every display setting. _units is left unset here as well.
        ''' </summary>
        Public Sub New(outputBlock As String, outputBlockLocation As OutputBlockLocation, h5Dataset As String, xmlName As String, longName As String, layerName As String, longDesc As String, unitType As UnitType, defaultCS As ColorScale, defaultValues() As Double, defaultUseDatasetMinMax As Boolean, Optional defaultStretchedSurfaceFill As Boolean = True, Optional virtualH5Dset As String = "", Optional needsProfile As Boolean = True)
            MyBase.New(xmlName, longName, layerName, longDesc, needsProfile, False, False, False, False, False, True, unitType, defaultCS, defaultValues, defaultUseDatasetMinMax, defaultStretchedSurfaceFill)
            Me.OutputBlock = outputBlock
            Me.OutputBlockLoc = outputBlockLocation
            Me.HDF5Dataset = h5Dataset
            VirtualHDF5Dataset = virtualH5Dset
        End Sub
#End Region

#Region "XML Save/Load"

        Public Overrides Sub XMLSave(node As System.Xml.XmlElement)
            MyBase.XMLSave(node)
            node.SetAttribute("OutputBlock", OutputBlock)
            ' The location is stored as readable text; for example, SummaryOutput is written as
            ' "Summary Output".
            node.SetAttribute("OutputBlockLocation", OutputBlockLocationToStr(OutputBlockLoc))
            node.SetAttribute("Dataset", HDF5Dataset)
            node.SetAttribute("UseDatasetMinMax", Me.DefaultUseDatasetMinMax.ToString)
            node.SetAttribute("VirtualDataset", VirtualHDF5Dataset)
            ' The profile flag is written from HasProfile under the name NeedsProfile. Both
            ' loaders pass it back as the needsProfile constructor argument.
            node.SetAttribute("NeedsProfile", HasProfile.ToString)
        End Sub
        Shared Function XMLLoad(node As System.Xml.XmlNode) As Generic2DMapType
            Dim blockName As String = Utilities.XML.StringAttribute(node, "OutputBlock", "")
            Dim outputBlockLocationStr As String = Utilities.XML.StringAttribute(node, "OutputBlockLocation", "")
            Dim blockLocation As OutputBlockLocation = OutputBlockLocation.UnsteadyTimeSeries
            ' A missing or unrecognised location string falls back to UnsteadyTimeSeries instead
            ' of failing.
            If OutputBlockLocationStrToEnum.ContainsKey(outputBlockLocationStr) Then blockLocation = OutputBlockLocationStrToEnum(outputBlockLocationStr)
            Dim datasetName As String = Utilities.XML.StringAttribute(node, "Dataset", "")
            Dim minMax As Boolean = Utilities.XML.BooleanAttribute(node, "UseDatasetMinMax", False)
            Dim virtualHDF5Dset As String = Utilities.XML.StringAttribute(node, "VirtualDataset", "")
            ' An absent NeedsProfile attribute loads as False.
            Dim needsProfileValue As Boolean = RasMapperLib.Utilities.XML.BooleanAttribute(node, "NeedsProfile", False)
            Return New Generic2DMapType(blockName, blockLocation, datasetName, minMax, virtualHDF5Dset, needsProfileValue)
        End Function
        ''' <summary>
        ''' Rebuilds an instance from the same values that XMLSave writes, here given as strings.
        ''' </summary>
        Public Shared Function LoadFromStrings(outputBlock As String, outputBlockLocationStr As String, hdf5Dataset As String, useMinMaxStr As String, virtualHDFDataset As String, needsProfileStr As String) As Generic2DMapType
            Dim useMinMax As Boolean = False
            ' Boolean.TryParse accepts "True" or "False" in any letter case, so the ToString
            ' output from XMLSave parses back. Any other text leaves useMinMax False.
            Boolean.TryParse(useMinMaxStr, useMinMax)
            Dim blockLocation As OutputBlockLocation = OutputBlockLocation.UnsteadyTimeSeries
            If OutputBlockLocationStrToEnum.ContainsKey(outputBlockLocationStr) Then blockLocation = OutputBlockLocationStrToEnum(outputBlockLocationStr)
            Dim needsProfileBool As Boolean = True
            ' Boolean.TryParse writes False when parsing fails, so an empty or unparseable string
            ' yields False even though the variable starts as True.
            Boolean.TryParse(needsProfileStr, needsProfileBool)
            Return New Generic2DMapType(outputBlock, blockLocation, hdf5Dataset, useMinMax, virtualHDFDataset, needsProfileBool)
        End Function
#End Region
    End Class
End Namespace
