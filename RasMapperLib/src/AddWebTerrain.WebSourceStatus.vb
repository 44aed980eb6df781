' Shows whether the USGS terrain server is reachable by updating a status icon and its tooltip,
' checked each time the pointer enters the icon while _dgvMode is USGS.
Imports System.Windows.Forms.Design.Behavior
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Imports RasMapperLib.Utilities
Imports Utility.Geometry

Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    Public Enum WebSource
        None = 0
        Mapzen = 1
        GRiD = 2
        USGS = 3
    End Enum

    ''' <summary>
    ''' The icon keeps its previous image until the awaited availability check finishes.
    ''' </summary>
    Private Async Function PingUSGSServer() As Task
        Dim bOnline As Boolean = Await _usgsRequests.ServerAvailable()
        If bOnline Then
            pbStatus.Image = My.Resources.WebService_16
            ToolTip1.SetToolTip(pbStatus, "Server Available")
        Else
            pbStatus.Image = My.Resources.NoWebService_16
            ToolTip1.SetToolTip(pbStatus, "Server Not Available")
        End If
    End Function

    Private Async Sub pbStatus_MouseEnter(sender As Object, e As EventArgs) Handles pbStatus.MouseEnter
        ' Other sources skip the check, leaving the icon unchanged.
        If _dgvMode = WebSource.USGS Then
            Await PingUSGSServer()
        End If
    End Sub
End Class
