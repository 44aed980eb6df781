Option Strict On
Option Explicit On

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.3.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100, 100")>  _
        Public Property RasMapperPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("RasMapperPosition"),Global.System.Drawing.Point)
            End Get
            Set
                Me("RasMapperPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1000, 800")>  _
        Public Property RasMapperSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("RasMapperSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("RasMapperSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100, 100")>  _
        Public Property AnimationPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("AnimationPosition"),Global.System.Drawing.Point)
            End Get
            Set
                Me("AnimationPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("700, 70")>  _
        Public Property AnimationSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("AnimationSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("AnimationSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("300")>  _
        Public Property RasMapperSlider() As Integer
            Get
                Return CType(Me("RasMapperSlider"),Integer)
            End Get
            Set
                Me("RasMapperSlider") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property FeatureLayerPropertiesPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("FeatureLayerPropertiesPosition"),Global.System.Drawing.Point)
            End Get
            Set
                Me("FeatureLayerPropertiesPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property FeatureLayerPropertiesSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("FeatureLayerPropertiesSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("FeatureLayerPropertiesSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ProjectSettingsXML() As String
            Get
                Return CType(Me("ProjectSettingsXML"),String)
            End Get
            Set
                Me("ProjectSettingsXML") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RasMapperTreeSplit() As Integer
            Get
                Return CType(Me("RasMapperTreeSplit"),Integer)
            End Get
            Set
                Me("RasMapperTreeSplit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RasMapperIsFullscreen() As Boolean
            Get
                Return CType(Me("RasMapperIsFullscreen"),Boolean)
            End Get
            Set
                Me("RasMapperIsFullscreen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100, 100")>  _
        Public Property RasInundationPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("RasInundationPosition"),Global.System.Drawing.Point)
            End Get
            Set
                Me("RasInundationPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("512, 605")>  _
        Public Property RasInundatiaonSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("RasInundatiaonSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("RasInundatiaonSize") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.RasMapperLib.My.MySettings
            Get
                Return Global.RasMapperLib.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
