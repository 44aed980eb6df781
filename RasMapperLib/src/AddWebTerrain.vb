' Declares the designer-managed half of a Windows Forms dialog that also implements
' IWebPolygonLayerController: its child controls, its disposal, and the state it keeps between
' events. Controls declared WithEvents can have handlers bound to them with Handles clauses, so
' renaming or replacing one of these fields breaks those bindings. Instance fields hold the
' displayed shapefile layer, a web polygon layer with its list of names, and query and sort state.
' Two Shared fields are common to every instance of the form.
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports Geospatial.Core
Imports Geospatial.Rendering
Imports Geospatial.Sparse
Imports RasMapperLib.Mapping

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try makes sure the base Form disposal in Finally still runs if releasing the
        ' components container throws. The container is released only on an explicit dispose, not
        ' when disposing is False.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents tbBottomRight As TextBox
    Friend WithEvents lblBottomRight As Label
    Friend WithEvents tbTopLeft As TextBox
    Friend WithEvents lblTopLeft As Label
    Friend WithEvents btnBrowseShp As Button
    Friend WithEvents tbShpfile As TextBox
    Friend WithEvents cbGeometry As ComboBox
    Friend WithEvents btnSetLatLong As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents btnBrowseTiff As Button
    Friend WithEvents tbDownloadDir As TextBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnQueryProducts As Button
    Friend WithEvents gbAvailableDataProducts As GroupBox
    Friend WithEvents dgv As DataGridView
    Friend WithEvents btnOK As Button
    Friend WithEvents chbE As CheckBox
    Friend WithEvents chbD As CheckBox
    Friend WithEvents chbC As CheckBox
    Friend WithEvents chbB As CheckBox
    Friend WithEvents chbA As CheckBox
    Friend WithEvents chbF As CheckBox
    Friend WithEvents tbCustom As TextBox
    Friend WithEvents pbQueryProducts As ProgressBarText
    Friend WithEvents Label4 As Label
    Friend WithEvents cbExtentSource As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents chbOther As CheckBox
    Friend WithEvents chbG As CheckBox
    Friend WithEvents cbDataType As ComboBox
    Friend WithEvents pbStatus As PictureBox
    Friend WithEvents pingTimer As Timer
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents chbOpenFolderAfterDownload As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lblTotalSize As Label
    Friend WithEvents gpQuery As GroupBox
    Friend WithEvents chbOnlyShowSelected As CheckBox
    Friend WithEvents lblTotalProducts As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents chbShowSelectedLast As CheckBox
    Friend WithEvents btnUncheckSelectedRows As Button
    Friend WithEvents btnCheckSelectedRows As Button
    Friend WithEvents lblFilter As Label
    Friend WithEvents btnApplyFilter As Button

    ''' <summary>
    ''' ChrW(30) is the ASCII record separator control code.
    ''' </summary>
    Private Const sDownload As String = ChrW(30)    'This is just a character that is not usually entered by users in any of their directory names, web paths, or shapefile attribute table column names.

    Private _shpLayer As FeatureLayer                                'display shapefile
    Private _allAvailableWebPolygonLayer As WebPolygonLayer
    Private _allAvailableWebPolygonNames As List(Of String)

    Private _success As Boolean
    Private _previousIndex As Integer
    Private _sortDirection As Boolean
    Private _downloadAllChecked As Boolean
    Private _availableFilters() As String

    ''' <summary>
    ''' Because it is Shared, this green pen of width 2.0 is created once for the class and used by
    ''' every instance of the form, not built again for each dialog.
    ''' </summary>
    Private Shared _userDefinedFeatLayerPen As New Pen(Brushes.Green, 2.0F)
    ''' <summary>
    ''' This Shared map is keyed by WebSource, and a Dictionary holds one value per key. So each
    ''' WebSource maps to at most one AddWebTerrain instance at a time, across all forms.
    ''' </summary>
    Private Shared _singletonDictionary As New Dictionary(Of WebSource, AddWebTerrain)

End Class
