' Defines the child polygon layer that holds class override regions for a land cover layer and
' stores them inside the parent's HDF file. Features live under the Classification Polygons group,
' with a managed Name attribute giving each polygon's class. Loading reads the group when it
' exists, and saving deletes the group and writes it again. Ending an edit session and hashing
' both report back to the parent, so its cached data and data hash follow the polygons.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System
Imports System.IO
Imports System.Data
Imports RasMapperLib.FeatureByPolygonQuery
Imports RasMapperLib.Compression
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Utilities
Imports Geospatial.Vectors
Imports Geospatial.Rendering
Imports Geospatial.Rasters
Imports H5Assist
Imports Utility
Imports Utility.Files
Imports Utility.Collections
Imports System.ComponentModel

Imports Utility.DataTable
Imports TiffAssist

Partial Public Class LandCoverLayer
    Inherits Layer

    Protected Interface ILandCoverClassificationLayer
    End Interface

    ''' <summary>The layer that comprises the LC polygons.</summary>
    Protected Class LandCoverClassificationLayer
        Inherits PolygonFeatureLayer
        Implements ILandCoverClassificationLayer

        Public Const HDFGroupName As String = "/Classification Polygons"
        Public Const AttributeDatasetName As String = "/Classification Polygons/Attributes"
        Public Const ClassificationColumnName As String = "Name"
        Private ReadOnly _parent As LandCoverLayer

        Public Overrides ReadOnly Property AutoUpdateOnSourceFileChange As Boolean = False
        Public Overrides ReadOnly Property CanRename As Boolean = False

        Public Sub New(lcl As LandCoverLayer)
            ' The layer reads and writes the parent's HDF file instead of a file of its own.
            MyBase.New(sOverridePolygonLayerName, lcl.HDFFilename)
            _parent = lcl
        End Sub


        Protected Overrides Sub LoadDefaultAttributeColumns()
            MyBase.LoadDefaultAttributeColumns()
            AddManagedAttributeColumn(ClassificationColumnName, "Classification", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        End Sub


        ''' <summary>
        ''' A missing group or an empty polygon set leaves the table empty without an error. Managed
        ''' columns are read only when the attributes dataset exists.
        ''' </summary>
        Protected Overrides Sub LoadFeatureTable()
            '  Try Loading the dataset into a datatable.  If the managed attributes exist, fill in classification name, else populate with default using classification ID.
            If Not FileExistsLong(_parent.HDFFilename) Then
                ErrorMessage = "Source file " & SourceFilename & " does not exist."
                Return
            End If
            Try


                Using hf = New H5Reader(_parent.HDFFilename)
                    If (Not hf.ExistsAsGroup(HDFGroupName)) Then
                        Return
                    End If


                    HDF5Storage.ReadPolyFeatures(Me, hf, HDFGroupName & "/Polygon", False, False)
                    ' Polygon orientation is made positive right after the features are read.
                    EnsurePositivePolygonOrientations()
                    If FeatureCount() = 0 Then
                        Return
                    End If

                    If hf.ExistsAsDataset(AttributeDatasetName) Then
                        ReadManagedColumns(hf, AttributeDatasetName)
                    End If
                End Using
            Catch ex As Exception
                'should not raise an exception, if a file does not contain any polygons, well then it does not contain any polygons
            End Try
        End Sub

        ''' <summary>
        ''' The group is deleted first, so saving zero features removes the polygons from the file
        ''' and returns True without creating the group again.
        ''' </summary>
        Protected Overrides Function SaveFeatureTableInternal() As Boolean
            Using hw = New H5Writer(_parent.HDFFilename)
                If hw.ExistsAsGroup(HDFGroupName) Then
                    hw.Delete(HDFGroupName)
                End If

                If (FeatureCount() = 0) Then
                    Return True
                End If

                hw.CreateGroup(HDFGroupName)

                ' Attributes are written before geometry into the newly created group.
                WriteManagedColumns(hw, AttributeDatasetName)
                HDF5Storage.WritePolygonFeatures(Me, hw, HDFGroupName & "/Polygon")
            End Using
            Return True
        End Function


        Public Function GetClassificationName(ByVal fid As Integer) As String
            Return GetFeatureName(fid)
        End Function

        Public Overrides Function GetFeatureEditor() As FeatureEditor
            Return New RegionsOverridesEditor(_parent)
        End Function

        ''' <summary>
        ''' After the base class ends the edit session, the parent clears its cached classification
        ''' and resampler and raises DataChanged.
        ''' </summary>
        Public Overrides Sub StopEditing(ByVal save As Boolean)
            MyBase.StopEditing(save)
            _parent.BaseDataUpdated()
        End Sub

        ''' <summary>
        ''' Appends each polygon's geometry hash and class name in feature order, so renaming a
        ''' class or moving a vertex changes the parent's data hash.
        ''' </summary>
        Public Sub HashAppend(ByVal hash As Utility.Hash)
            For i As Integer = 0 To FeatureCount() - 1
                Polygon(i).MD5HashAppend(hash)
                hash.Add(GetClassificationName(i))
            Next
        End Sub
    End Class
End Class
