Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.3.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced),  _
     Global.System.Runtime.InteropServices.ComVisibleAttribute(false),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(RegistrySettingsProvider))>  _
    Partial Public NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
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
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("en;de;es;fr;el;hu;it;nl;cs;ro;sv;tr;ja;zh;ko")>  _
        Public ReadOnly Property Languages() As String
            Get
                Return CType(Me("Languages"),String)
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property Language() As String
            Get
                Return CType(Me("Language"),String)
            End Get
            Set
                Me("Language") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property NetworkTimeout() As Integer
            Get
                Return CType(Me("NetworkTimeout"),Integer)
            End Get
            Set
                Me("NetworkTimeout") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("xlArrangeStyleVertical")>  _
        Public Property ArrangeStyle() As Global.Microsoft.Office.Interop.Excel.XlArrangeStyle
            Get
                Return CType(Me("ArrangeStyle"),Global.Microsoft.Office.Interop.Excel.XlArrangeStyle)
            End Get
            Set
                Me("ArrangeStyle") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("msoCTPDockPositionLeft")>  _
        Public Property FormDockPosition() As Global.Microsoft.Office.Core.MsoCTPDockPosition
            Get
                Return CType(Me("FormDockPosition"),Global.Microsoft.Office.Core.MsoCTPDockPosition)
            End Get
            Set
                Me("FormDockPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100,100,325,700")>  _
        Public Property FormRect() As Global.System.Windows.Rect
            Get
                Dim value As Object = Me("FormRect")
                If (value Is Nothing) Then
                    Return New Global.System.Windows.Rect
                Else
                    Return CType(value,Global.System.Windows.Rect)
                End If
            End Get
            Set
                Me("FormRect") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("325")>  _
        Public Property FormWidth() As Integer
            Get
                Return CType(Me("FormWidth"),Integer)
            End Get
            Set
                Me("FormWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("t10;t12;t10;t12;t09;t09;t11;t11;t13;t13;t14;t14;t15;t15")>  _
        Public Property HighlightColors() As String
            Get
                Return CType(Me("HighlightColors"),String)
            End Get
            Set
                Me("HighlightColors") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property HighlightTheme() As Integer
            Get
                Return CType(Me("HighlightTheme"),Integer)
            End Get
            Set
                Me("HighlightTheme") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ProjectFolder() As String
            Get
                Return CType(Me("ProjectFolder"),String)
            End Get
            Set
                Me("ProjectFolder") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ReportFolder() As String
            Get
                Return CType(Me("ReportFolder"),String)
            End Get
            Set
                Me("ReportFolder") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ReportTemplate() As String
            Get
                Return CType(Me("ReportTemplate"),String)
            End Get
            Set
                Me("ReportTemplate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<Settings><HighlightType>1</HighlightType></Settings>")>  _
        Public Property ProjectSettings() As String
            Get
                Return CType(Me("ProjectSettings"),String)
            End Get
            Set
                Me("ProjectSettings") = value
            End Set
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public ReadOnly Property ProjectPasswords() As Boolean
            Get
                Return CType(Me("ProjectPasswords"),Boolean)
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property MatchProperty() As Integer
            Get
                Return CType(Me("MatchProperty"),Integer)
            End Get
            Set
                Me("MatchProperty") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property MatchScope() As Integer
            Get
                Return CType(Me("MatchScope"),Integer)
            End Get
            Set
                Me("MatchScope") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property MatchInclude() As Integer
            Get
                Return CType(Me("MatchInclude"),Integer)
            End Get
            Set
                Me("MatchInclude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<DocumentReferenceCollection xmlns=""http://schemas.actiprosoftware.com/winfx/xaml/s"& _ 
            "hared"" />")>  _
        Public Property RecentProjects() As String
            Get
                Return CType(Me("RecentProjects"),String)
            End Get
            Set
                Me("RecentProjects") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RecentPath() As String
            Get
                Return CType(Me("RecentPath"),String)
            End Get
            Set
                Me("RecentPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property RecentProject() As String
            Get
                Return CType(Me("RecentProject"),String)
            End Get
            Set
                Me("RecentProject") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property OpenOnStartInt() As Integer
            Get
                Return CType(Me("OpenOnStartInt"),Integer)
            End Get
            Set
                Me("OpenOnStartInt") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ReportHighlightDiffs() As Boolean
            Get
                Return CType(Me("ReportHighlightDiffs"),Boolean)
            End Get
            Set
                Me("ReportHighlightDiffs") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ReportXmlConvertDates() As Boolean
            Get
                Return CType(Me("ReportXmlConvertDates"),Boolean)
            End Get
            Set
                Me("ReportXmlConvertDates") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ReportHighlightDiffs_Entire() As Boolean
            Get
                Return CType(Me("ReportHighlightDiffs_Entire"),Boolean)
            End Get
            Set
                Me("ReportHighlightDiffs_Entire") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ResultsDetailGrouping() As Integer
            Get
                Return CType(Me("ResultsDetailGrouping"),Integer)
            End Get
            Set
                Me("ResultsDetailGrouping") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ResultsDetailDisplayInt() As Integer
            Get
                Return CType(Me("ResultsDetailDisplayInt"),Integer)
            End Get
            Set
                Me("ResultsDetailDisplayInt") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property SynchronizedScrolling() As Boolean
            Get
                Return CType(Me("SynchronizedScrolling"),Boolean)
            End Get
            Set
                Me("SynchronizedScrolling") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property UpdateEmptyCells() As Boolean
            Get
                Return CType(Me("UpdateEmptyCells"),Boolean)
            End Get
            Set
                Me("UpdateEmptyCells") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property UpdateEntireRange() As Boolean
            Get
                Return CType(Me("UpdateEntireRange"),Boolean)
            End Get
            Set
                Me("UpdateEntireRange") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property UpdateOptionsInt() As Integer
            Get
                Return CType(Me("UpdateOptionsInt"),Integer)
            End Get
            Set
                Me("UpdateOptionsInt") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property UndoHighlightingInt() As Integer
            Get
                Return CType(Me("UndoHighlightingInt"),Integer)
            End Get
            Set
                Me("UndoHighlightingInt") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property UndoOutliningInt() As Integer
            Get
                Return CType(Me("UndoOutliningInt"),Integer)
            End Get
            Set
                Me("UndoOutliningInt") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DisableUpdateControls() As Boolean
            Get
                Return CType(Me("DisableUpdateControls"),Boolean)
            End Get
            Set
                Me("DisableUpdateControls") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property EnableDevCode() As Boolean
            Get
                Return CType(Me("EnableDevCode"),Boolean)
            End Get
            Set
                Me("EnableDevCode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property EnableFilterPattern() As Boolean
            Get
                Return CType(Me("EnableFilterPattern"),Boolean)
            End Get
            Set
                Me("EnableFilterPattern") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DisableOneDriveMapping() As Boolean
            Get
                Return CType(Me("DisableOneDriveMapping"),Boolean)
            End Get
            Set
                Me("DisableOneDriveMapping") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://activation.example/scripts/actserver.php")>  _
        Public Property ActivationServerUrl() As String
            Get
                Return CType(Me("ActivationServerUrl"),String)
            End Get
            Set
                Me("ActivationServerUrl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.updates.example/scripts/version11.php")>  _
        Public Property VersionServerUrl() As String
            Get
                Return CType(Me("VersionServerUrl"),String)
            End Get
            Set
                Me("VersionServerUrl") = value
            End Set
        End Property
        
        Friend Sub ResetValue(ByVal propname As String)
            Try
                Dim prop = Me.PropertyValues.Item(propname)
                If Not prop.UsingDefaultValue Then
                    prop.PropertyValue = prop.Property.DefaultValue
                    prop.Deserialized = False
                End If
            Catch ex As Exception
                Throw New Exception("Setting.PropertyName Error:" & ex.Message)
            End Try
        End Sub
        
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            Try
                If (xl IsNot Nothing) AndAlso
                   (UI.mgr IsNot Nothing) AndAlso
                   (UI.mgr.PrjControl IsNot Nothing) Then
                    UI.mgr.PrjControl.SaveRecentDocs()
                End If
            Catch ex As Exception
                'ignore
            End Try
        End Sub

        Public Property UndoHighlighting() As UndoResponse
            Get
                Return CType(UndoHighlightingInt, UndoResponse)
            End Get
            Set(value As UndoResponse)
                UndoHighlightingInt = CInt(value)
            End Set
        End Property

        Public Property UndoOutlining() As UndoResponse
            Get
                Return CType(UndoOutliningInt, UndoResponse)
            End Get
            Set(value As UndoResponse)
                UndoOutliningInt = CInt(value)
            End Set
        End Property

        Public Property OpenOnStart() As OpenOnStart
            Get
                Return CType(OpenOnStartInt, OpenOnStart)
            End Get
            Set(value As OpenOnStart)
                OpenOnStartInt = CInt(value)
            End Set
        End Property

        Public Property UpdateOptions() As UpdateOptions
            Get
                Return CType(UpdateOptionsInt, UpdateOptions)
            End Get
            Set(value As UpdateOptions)
                UpdateOptionsInt = CInt(value)
            End Set
        End Property

        Public Property ResultsDetailDisplay() As ResultsViewDetails
            Get
                Return CType(ResultsDetailDisplayInt, ResultsViewDetails)
            End Get
            Set(value As ResultsViewDetails)
                ResultsDetailDisplayInt = CInt(value)
            End Set
        End Property

        Public ReadOnly Property ReportFolderDefault() As String
            Get
                Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Dorveren Reports")
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.Dorveren.My.MySettings
            Get
                Return Global.Dorveren.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
