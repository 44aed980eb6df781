Imports Geospatial.GDALAssist

Namespace Scripting
''' <summary>
''' Helper class to either: (a) write the shared SRS to disk, or 
''' (b) get the shared SRS from disk. (a) is needed on certain command lines.
''' (b) is needed when we launch a command line from RAS Mapper itself.
''' </summary>
Public Class SetSRSHelper
    Implements IDisposable

    ''' <summary>
    ''' Filename of the incoming SRS. If we accidentally override this, 
    ''' then we want to set it back to its original value.
    ''' </summary>
    Dim _initialSRSFilename As String

    ''' <summary>
    ''' File that what we want to denote the shared SRS (if we create it from a Terrain layer)
    ''' </summary>
    Dim _tempSRSFilename As String

    ''' <summary>
    ''' Use inside a Using block: construction may replace SharedData.SRSFilename, and Dispose puts
    ''' back the value saved here.
    ''' </summary>
    Public Sub New(trLayer As TerrainLayer, Optional forceOverwriteSRSFilename As Boolean = False)
        _initialSRSFilename = SharedData.SRSFilename

        ' An acceptable existing SRS is kept unless forced. Dispose then restores that same value.
        If SharedData.IsSRSFilenameOK AndAlso Not forceOverwriteSRSFilename Then
            Return
        End If

        ' See if we can find it

        Dim proj As Projection = Nothing
        ' Any failure reading the projection from trLayer(0) is swallowed and leaves SharedData
        ' unchanged.
        Try
            Using raster As GDALRaster = New GDALRaster(trLayer(0))
                proj = raster.GetProjection()
            End Using
        Catch ex As Exception
            ' Don't worry about it
        End Try

        If proj IsNot Nothing AndAlso proj.IsValid <> SRSValidation.Invalid Then
            ' This temporary file belongs to this helper and is deleted on Dispose.
            _tempSRSFilename = IO.Path.GetTempFileName()
            proj.ExportEsri(_tempSRSFilename)

            SharedData.SRSFilename = _tempSRSFilename
        End If

    End Sub

    ''' <summary>
    ''' A failure loading rasmapFile throws from the constructor, before any Using block can dispose
    ''' the helper.
    ''' </summary>
    Public Sub New(rasmapFile As String, Optional forceOverwriteSRSFilename As Boolean = False)
        _initialSRSFilename = SharedData.SRSFilename

        If SharedData.IsSRSFilenameOK AndAlso Not forceOverwriteSRSFilename Then
            Return
        End If

        Dim root As New Xml.XmlDocument()
        root.Load(rasmapFile)
        SharedData.SRSFilename = RASMapperCom.GetSRSFromRasmapDoc(root, rasmapFile)
    End Sub

    ''' <summary>
    ''' SRSFilename is restored even when deleting the temporary file fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Try
            If Not String.IsNullOrEmpty(_tempSRSFilename) AndAlso IO.File.Exists(_tempSRSFilename) Then
                IO.File.Delete(_tempSRSFilename)
            End If
        Catch ex As Exception

        End Try

        ' Whatever happens, set the share SRSFilename back to its original value.
        SharedData.SRSFilename = _initialSRSFilename
    End Sub
End Class
End Namespace
