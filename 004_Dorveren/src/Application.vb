' Provides the one shared application object that attaches the add-in to a single Excel instance
' and holds the active project, status texts, colour map, license and UI language, announcing
' changes through PropertyChanged for bound views. Setting ExcelInstance to an Excel object runs
' Connect, which checks the calling assembly and license, applies the language and loads the
' macros. Setting it to Nothing runs Disconnect, which undoes this and drops cached state. A
' second connect while one is held throws, so Disconnect must come first. The latest version is
' fetched lazily on first read of LatestVersion and arrives later through the download completion
' handler.
Imports System.ComponentModel
Imports Dorveren.Wpf
Imports Dorveren.Wpf.Localization
Imports Dorveren.Wpf.Localization.LocalizationHelper

<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class Application
    Implements INotifyPropertyChanged
    Implements IDisposable

#Region "Application Events"

    ''' <summary>
    ''' Raised by the ActiveProject setter, only after a non-Nothing project is assigned.
    ''' </summary>
    Friend Event ProjectActivate()
    ''' <summary>
    ''' Raised only through RaiseProjectDispose, and only while a project is active.
    ''' </summary>
    Friend Event ProjectDispose()
    ''' <summary>
    ''' Raised only through RaiseWindowStateChange, which passes the minimized flag through
    ''' unchanged.
    ''' </summary>
    Friend Event WindowStateChange(ByVal IsMinimized As Boolean)

#End Region

#Region "Constructor and Singleton"

    ''' <summary>
    ''' Private so that the only instance is the one created by the nested Singleton holder.
    ''' </summary>
    Private Sub New()
        Me._versionError = String.Empty
    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Singleton.instance is typed Object, so the return converts it back to Application.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As Application
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        Get
            Return Singleton.instance
        End Get
    End Property

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Shared ReadOnly Property InteropInstance() As Interop.Application
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        Get
            Return InteropSingleton.instance
        End Get
    End Property

    ''' <summary>
    ''' The runtime runs each holder's static initializer once, so each instance is created a single
    ''' time.
    ''' </summary>
    Private Class Singleton
        Friend Shared ReadOnly instance As Object = New Application
    End Class

    Private Class InteropSingleton
        ''' <summary>
        ''' The interop wrapper is built around the same singleton, so reading InteropInstance also
        ''' creates the Application object if it does not exist yet.
        ''' </summary>
        Friend Shared ReadOnly instance As New Interop.Application(Singleton.instance)
    End Class

#End Region

#Region "Application.Disposal"

    Private _Disposed As Boolean

    ''' <summary>
    ''' Guarded by _Disposed so only the first call disconnects; later calls exit at once.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If _Disposed = True Then Exit Sub
        TrackTraceHelper.TT("Application", "Disposing")
        Me.Disconnect()
        _Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Enable DIRECT manipulation"

    ''' <summary>
    ''' Set only by Connect and cleared by Disconnect; Nothing means no Excel is attached.
    ''' </summary>
    Private _xlApp As Microsoft.Office.Interop.Excel.Application

    Public Property ExcelInstance() As Microsoft.Office.Interop.Excel.Application
        Get
            Return Me._xlApp
        End Get
        Set(value As Microsoft.Office.Interop.Excel.Application)
            ' Assigning an object while one is held throws, so switching instances needs a Nothing
            ' assignment first.
            If value Is Nothing Then
                Me.Disconnect()
            Else
                If Me._xlApp IsNot Nothing Then Throw New ArgumentException("Already connected to an instance")
                Me.Connect(value)
                ' Environment lines are traced only after Connect returns; a failed license check
                ' throws before them.
                TrackTraceHelper.TT("Environment", String.Format("Velreren    : {0}", GenericExtensions.GetSYInfo))
                TrackTraceHelper.TT("Environment", String.Format("Excel   : {0}", GenericExtensions.GetXLInfo))
                TrackTraceHelper.TT("Environment", String.Format("Windows : {0}", GenericExtensions.GetOSInfo))
                TrackTraceHelper.TT("Environment", String.Format("Runtime : {0}", GenericExtensions.GetRTInfo))
            End If
        End Set
    End Property

    Public Shared Property CalledFromInterop As Boolean
    Private _AddinInstance As Object
    Public Property AddinInstance() As Object
        Get
            Return Me._AddinInstance
        End Get
        Set(value As Object)
            Me._AddinInstance = value
        End Set
    End Property

#End Region

#Region "States and WorkingSets"

    Private _ActiveProject As Project
    Public Property ActiveProject() As Project
        Get
            Return Me._ActiveProject
        End Get
        Friend Set(ByVal value As Project)
            ' The previous project is disposed before replacement unless already disposed;
            ' assigning the same project again disposes it too.
            If Me._ActiveProject IsNot Nothing AndAlso Not Me._ActiveProject.IsDisposed Then
                Me._ActiveProject.Dispose()
            End If
            Me._ActiveProject = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveProject"))
            ' Clearing the project raises PropertyChanged but not ProjectActivate.
            If Me._ActiveProject IsNot Nothing Then RaiseEvent ProjectActivate()
        End Set
    End Property

    Private _Colors As ColorMap
    ''' <summary> Gets the <see cref = "ColorMap">colors</see> that are used
    ''' by Velreren to mark difference rows with certain colors. </summary>
    Public ReadOnly Property Colors() As ColorMap
        Get
            ' Created on first read and dropped by Disconnect, so the first read after
            ' reconnecting builds a fresh map.
            If Me._Colors Is Nothing Then
                Me._Colors = New ColorMap
            End If
            Return Me._Colors
        End Get
    End Property

    ''' <summary> Status text used for full screen progress UI. </summary>
    Public ReadOnly Property StatusText() As String
        Get
            Return _StatusText
        End Get
    End Property

    ''' <summary> Analysis status (like 34 differences). <c>Nothing</c> while 
    ''' counting or when no projects are loaded. </summary>
    Public ReadOnly Property StatusDiff() As String
        Get
            Return _StatusDiff
        End Get
    End Property

    ''' <summary> Additional analysis status (like the number of items that were
    ''' processed). <c>Nothing</c> while updating values or when no projects
    ''' are loaded. </summary>
    Public ReadOnly Property StatusDone() As String
        Get
            Return _StatusDone
        End Get
    End Property

    Private _StatusText As String
    Private _StatusDiff As String
    Private _StatusDone As String

    ''' <summary> Sets the text and values for <see cref = "StatusText">
    ''' </see>, <see cref = "StatusDiff"></see> and <see cref = "StatusDone">
    ''' </see>. Does not propagate <c>Nothing</c> values. </summary>
    Friend Sub SetStatus(ByVal text As String, ByVal diff As Int32?, ByVal done As Int32?)
        ' The three-argument If treats the nullable count as a Boolean, so a count of 0 leaves the
        ' field Nothing just like a missing count; 1234 becomes 1,234 under an English culture.
        Me._StatusText = text
        Me._StatusDiff = If(diff, String.Format("{0:N0}", diff), Nothing)
        Me._StatusDone = If(done, String.Format("{0:N0}", done), Nothing)
        ' All three notifications are raised on every call, even for values that did not change.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusText"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusDiff"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusDone"))
    End Sub

#End Region

#Region "Version Info"

    Public ReadOnly Property AssemblyVersion As Version
        Get
            Return My.Application.Info.Version
        End Get
    End Property

    Private _latestVersion As Version
    Public ReadOnly Property LatestVersion As Version
        Get
            ' The first read starts one asynchronous download unless update controls are disabled;
            ' a non-Nothing checker marks a download in progress, so later reads do not start
            ' another, and the property returns Nothing until the result arrives.
            If _latestVersion Is Nothing AndAlso _versionChecker Is Nothing AndAlso Not My.Settings.DisableUpdateControls Then
                _versionChecker = New NetClient
                _versionChecker.DownloadStringAsync(New Uri(My.Settings.VersionServerUrl))
            End If
            Return _latestVersion
        End Get
    End Property

    Private _versionError As String = String.Empty
    Public ReadOnly Property VersionError As String
        Get
            Return _versionError
        End Get
    End Property

    Public ReadOnly Property VersionIsUptodate() As Boolean
        Get
            ' A missing latest version or any recorded error counts as up to date, so a failed
            ' check never reports an update.
            If LatestVersion Is Nothing OrElse _versionError.Length > 0 Then Return True
            Return AssemblyVersion >= LatestVersion
        End Get
    End Property

    Private WithEvents _versionChecker As NetClient

    ''' <summary>
    ''' Every branch sets both _versionError and _latestVersion, so once this runs LatestVersion no
    ''' longer starts a download.
    ''' </summary>
    Private Sub _versionChecker_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles _versionChecker.DownloadStringCompleted
        If e.Error IsNot Nothing Then
            _versionError = "No connection"
            _latestVersion = New Version("0.0.0.0")
        ElseIf e.Cancelled Then
            _versionError = "Cancelled"
            _latestVersion = New Version("0.0.0.0")
        ElseIf e.Result.Length Then
            Try
                _versionError = String.Empty
                _latestVersion = New Version(e.Result.Split.FirstOrDefault)
            Catch ex As Exception
                _versionError = "Error parsing version info."
                _latestVersion = New Version("11.9")
            End Try
        Else
            _versionError = "Error parsing version info."
            _latestVersion = New Version("0.0.0.0")
        End If

        ' The client is released after each completion; setting the WithEvents field to Nothing
        ' also detaches this handler.
        With _versionChecker
            If .IsBusy Then .CancelAsync()
            .Dispose()
        End With
        _versionChecker = Nothing


        ' Raised after all state is set so bindings read final values; VersionIsUptodate depends
        ' on both fields.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VersionError"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LatestVersion"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VersionIsUptodate"))
    End Sub
#End Region

#Region "Settings and Resources"

    Public ReadOnly Property Settings() As My.MySettings
        Get
            Return My.Settings
        End Get
    End Property

    ''' <summary>
    ''' Looks up the string for My.Resources.Culture; ResourceManager returns Nothing for an unknown
    ''' name.
    ''' </summary>
    Public Shared Function GetNamedResource(ByVal name As String) As String
        Return My.Resources.ResourceManager.GetString(name, My.Resources.Culture)
    End Function

    Public Shared Function GetNamedResourceObject(ByVal name As String) As Object
        Return My.Resources.ResourceManager.GetObject(name, My.Resources.Culture)
    End Function

#End Region

#Region "Internals"

    ''' <summary>
    ''' NotSameAssembly ends True when the caller is this assembly or its token matches; otherwise a
    ''' Developer edition license is required, and the exception is thrown before any state is
    ''' changed.
    ''' </summary>
    Friend Sub Connect(ByVal instance As Microsoft.Office.Interop.Excel.Application)
        If instance Is Nothing Then Throw New ArgumentNullException("instance")
        Dim NotSameAssembly As Boolean = False
        Dim ThisPublicKeyToken As Byte() = System.Reflection.Assembly.GetExecutingAssembly.GetName.GetPublicKeyToken
        Dim CallingPublicKeyToken As Byte() = System.Reflection.Assembly.GetCallingAssembly.GetName.GetPublicKeyToken
        ' The first eight bytes of each token are compared only when the lengths match. Otherwise
        ' a Developer edition is required.
        ' The caller is this assembly itself (an unsigned build has empty tokens, which
        ' ToInt64 cannot read), or signed with the same key.
        If System.Reflection.Assembly.GetCallingAssembly() Is System.Reflection.Assembly.GetExecutingAssembly() Then
            NotSameAssembly = True
        ElseIf ThisPublicKeyToken.Length = CallingPublicKeyToken.Length AndAlso ThisPublicKeyToken.Length >= 8 Then
            NotSameAssembly = BitConverter.ToInt64(CallingPublicKeyToken, 0) = BitConverter.ToInt64(ThisPublicKeyToken, 0)
        End If
        If Not NotSameAssembly AndAlso Me.License.Edition <> Licensing.Editions.Developer Then
            Throw New Exception("Developer license required to connect from external assembly")
        End If
        ' The Excel reference is stored first, before the clipboard, language, separator and macro
        ' steps that follow.
        Me._xlApp = instance
        ClipboardStopCollecting(Me._xlApp)
        ' Re-assigning the stored language runs the UILanguage setter, which validates it and
        ' applies the cultures.
        Me.UILanguage = My.Settings.Language
        My.Globals.intlSeps = Separators(My.Globals.xl)
        ' The add-in's macros and styles, which every compare job and report needs; Disconnect unloads them.
        My.Macros.Load()
    End Sub

    Friend Sub Disconnect()
        ' Without an attached Excel nothing is undone, so repeated calls, including from Dispose,
        ' do nothing.
        If Me._xlApp Is Nothing Then Exit Sub
        UI.ShutDown()
        ' The add-in workbook is open in this Excel, not in the next one connected.
        My.Macros.Unload()
        ' A pending version download is cancelled and released along with the connection.
        If Me._versionChecker IsNot Nothing Then
            If Me._versionChecker.IsBusy Then Me._versionChecker.CancelAsync()
            Me._versionChecker.Dispose()
            Me._versionChecker = Nothing
        End If
        ' The project field is cleared directly, bypassing the ActiveProject setter, so the
        ' project is not disposed and no events are raised.
        Me._Colors = Nothing
        Me._License = Nothing
        Me._ActiveProject = Nothing
        Me._xlApp = Nothing
        Me.AddinInstance = Nothing
    End Sub

    Private _License As Licensing.License
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public ReadOnly Property License As Licensing.License
        Get
            ' Created on first read; Disconnect clears it, so a later Connect that checks the
            ' edition builds a new license.
            If Me._License Is Nothing Then Me._License = New Licensing.License
            Return Me._License
        End Get
    End Property

    Friend Sub RaiseProjectDispose()
        If Me.ActiveProject IsNot Nothing Then
            RaiseEvent ProjectDispose()
        End If
    End Sub

    Friend Sub RaiseWindowStateChange(IsMinimized As Boolean)
        RaiseEvent WindowStateChange(IsMinimized)
    End Sub

#End Region

#Region "UI Language and Cultures"

    Public Property UILanguage() As String
        Get
            Return My.Settings.Language
        End Get
        Set(ByVal value As String)
            ' An empty or unlisted code falls back to the first configured language, so "xx" with
            ' Languages "en;de" becomes "en".
            If String.IsNullOrEmpty(value) OrElse Not UILanguages.Exists(Function(f) f.ISO = value) Then value = UILanguages.First.ISO
            If My.Settings.Language <> value Then My.Settings.Language = value
            ' When the chosen language matches the formatting culture, its full name is used, so
            ' with culture de-CH and value "de" the UI culture becomes de-CH.
            If My.Application.Culture.TwoLetterISOLanguageName = value Then
                My.Application.ChangeUICulture(My.Application.Culture.Name)
            Else
                My.Application.ChangeUICulture(value)
            End If
            ' Number and date formats are copied from the formatting culture so UI text follows
            ' regional settings rather than the language's defaults.
            My.Application.UICulture.NumberFormat = My.Application.Culture.NumberFormat
            My.Application.UICulture.DateTimeFormat = My.Application.Culture.DateTimeFormat
            ' A failure setting the localization culture only beeps; the setting and change
            ' notification still go through.
            Try
                CultureManager.UICulture = My.Application.UICulture
            Catch ex As Exception
                Beep()
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UILanguage"))
        End Set
    End Property
    ''' <summary>
    ''' Built once from the semicolon-separated Languages setting and not rebuilt afterwards; each
    ''' entry holds the two-letter code with native and English names in proper case.
    ''' </summary>
    Private langs As List(Of LanguageInfo)
    Public ReadOnly Property UILanguages() As List(Of LanguageInfo)
        Get
            If langs Is Nothing Then
                langs = New List(Of LanguageInfo)
                For Each lng In My.Settings.Languages.Split(";"c)
                    ' GetCultureInfo throws for an unknown culture name, so one bad entry makes
                    ' this property throw.
                    Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(lng)
                    langs.Add(New LanguageInfo(ci.TwoLetterISOLanguageName, StrConv(ci.NativeName, VbStrConv.ProperCase), StrConv(ci.EnglishName, VbStrConv.ProperCase)))
                Next
            End If
            Return langs
        End Get
    End Property

#End Region

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Lets pending window messages run, so Excel and the panes repaint in long loops.
    ''' </summary>
    Friend Shared Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
