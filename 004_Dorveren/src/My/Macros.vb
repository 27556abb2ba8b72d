' Opens a helper add-in workbook from the running assembly's folder in Excel, read-only, and
' checks that its macros can run. It then runs the add-in's named macros with up to three
' arguments and turns COM failures into readable exceptions. Load must succeed before Run, since
' Run throws while the workbook reference is empty, and Unload closes and releases that reference.
' When VBA is not ready, IsVBADisabled uses the registry to explain why.
Namespace My
	<Global.System.Runtime.InteropServices.ComVisible(False)>
	Friend Class Macros
		Friend Const File As String = "Dorveren.11.xlam"

		Friend Const LoadStyles As String = "Dorveren.11.xlam!LoadStyles"
		Friend Const ReadFormats As String = "Dorveren.11.xlam!ReadFormats"
		Friend Const IsFormula As String = "Dorveren.11.xlam!GetIsFormula"
		Friend Const FormulaText As String = "Dorveren.11.xlam!GetFormulaText"
		Friend Const GetColors As String = "Dorveren.11.xlam!GetColors"
		Friend Const ExtractRng As String = "Dorveren.11.xlam!ExtractRange"
		Friend Const SetColors As String = "Dorveren.11.xlam!SetColors"
		Friend Const SetColorAdr As String = "Dorveren.11.xlam!SetColorsByAddr"
		Friend Const WriteDiffs As String = "Dorveren.11.xlam!WriteDiffs"
		Friend Const IgnoreErrors As String = "Dorveren.11.xlam!IgnoreErrors"
		Private Const Test As String = "Dorveren.11.xlam!Test"
		Private Shared _xlam As Microsoft.Office.Interop.Excel.Workbook

		''' <summary>
		''' Returns True when there is no Excel, so Load does nothing then; a reference flagged by
		''' IsNada is cleared so the next Load reopens the workbook.
		''' </summary>
		Public Shared ReadOnly Property IsLoaded As Boolean
			Get
				If xl Is Nothing Then
					Return True
				ElseIf _xlam Is Nothing Then
					Return False
				ElseIf _xlam.IsNada Then
					_xlam = Nothing
					Return False
				Else
					Return True
				End If
			End Get
		End Property

		Public Shared Sub Load()
			If IsLoaded Then Exit Sub
			' The add-in must sit beside this assembly; the folder comes from the assembly's code
			' base URI, converted to a local path.
			Dim wbPath = IO.Path.Combine(IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath), File)
			If Not IO.File.Exists(wbPath) Then UI.Msg(String.Format("Failed to find required XLAM{0}{1}{2}{3}\{4}", vbLf, wbPath, vbLf, My.Application.Info.DirectoryPath, File), UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.OK, Windows.MessageBoxResult.OK, "Dorveren 11") : Exit Sub
			' Alerts are off only while opening and are restored in Finally, so a failed open does
			' not leave Excel silent.
			Dim _roDiag = xl.DisplayAlerts
			Try
				xl.DisplayAlerts = False
				Macros._xlam = xl.Workbooks.Open(wbPath, UpdateLinks:=False, [ReadOnly]:=True, AddToMru:=False)
				Macros._xlam.Saved = True
			Catch ex As Exception
				UI.Msg(String.Format("Failed to open required XLAM{0}{1}{2}Error:{3}{4}", vbLf, wbPath, vbLf, vbLf, ex.Message), UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.OK, Windows.MessageBoxResult.OK, "Dorveren 11")
				Exit Sub
			Finally
				If xl.DisplayAlerts <> _roDiag Then xl.DisplayAlerts = _roDiag
			End Try
			Try
				' Only a False result leads to the disabled-macros message; the exceptions Run
				' raises for COM failures are not ApplicationException and propagate.
				If Not CBool(Run(Test)) Then Throw New ApplicationException
			Catch ex As ApplicationException
				UI.Msg("Macros appear to be disabled...", UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.OK, Windows.MessageBoxResult.OK, "Dorveren 11")
			End Try
		End Sub

		Public Shared Sub Unload()
			If Macros._xlam IsNot Nothing Then
				Try
					Macros._xlam.Saved = True
					Macros._xlam.Close(SaveChanges:=False)
				Catch
				Finally
					' Close failures are swallowed, but the COM reference is still released and
					' cleared so IsLoaded turns False.
					Macros._xlam.COMRelease()
					Macros._xlam = Nothing
				End Try
			End If
		End Sub

		Public Shared Function Run(Macro As String, ParamArray Args() As Object) As Object
			If _xlam Is Nothing Then Throw New Exception("RunMacro:Dorveren.11.xlam not loaded")
			Try
				' Four or more arguments raise NotImplementedException.
				Select Case Args.Length
					Case 0 : Return xl.Run(Macro)
					Case 1 : Return xl.Run(Macro, Args(0))
					Case 2 : Return xl.Run(Macro, Args(0), Args(1))
					Case 3 : Return xl.Run(Macro, Args(0), Args(1), Args(2))
					Case Else : Throw New NotImplementedException
				End Select
			Catch ex As System.Runtime.InteropServices.COMException
				Dim errorcode = ex.ErrorCode
				' Names the macro without its workbook prefix and shows the HRESULT as eight hex
				' digits, so -1 appears as FFFFFFFF.
				Throw New Exception("RunMacro:" & Replace(Macro, "Dorveren.11.xlam!", "") & ":Code: " & ex.ErrorCode.ToString("X8"))
			End Try
		End Function

		Public Shared Function IsVBADisabled() As Boolean
			' Past this check the dialog is always shown and True is returned, whatever the user
			' answers.
			If xl.VbaReady Then Return False
			Dim Reason As String = Nothing
			Dim msg As String = My.Resources.DialogVBA_1
			Const nl As String = Chr(10) : Const tb As String = vbTab
			msg &= $"{nl}{nl}"
			' The policy switch is checked before the runtime installation; the last branch covers
			' neither cause being found.
			If IsVbaOff(Reason) Then
				msg &= My.Resources.DialogVBA_2
				msg &= $"{nl}{Reason}{nl}VBAOFF{tb}REG_DWORD{tb}1"
			ElseIf Not IsVbaInstalled() Then
				msg &= My.Resources.DialogVBA_3
			Else
				msg &= My.Resources.DialogVBA_4
			End If
			msg &= $"{nl}{nl}"
			msg &= My.Resources.DialogVBA_5
			If UI.Msg(msg, UI.Owner.Excel, Windows.MessageBoxImage.Error, Windows.MessageBoxButton.YesNo, Windows.MessageBoxResult.No, "Dorveren 11") = Windows.MessageBoxResult.Yes Then
				Dim _url = Nothing
				If sy.UILanguage.Equals("de", StringComparison.OrdinalIgnoreCase) Then
					_url = "https://hilfe11.docs.example/index.html?vba_nicht_installiert.htm"
				Else
					_url = "https://help11.docs.example/index.html?vba_missing.htm"
				End If
				Process.Start(_url)
			End If
			Return True
		End Function

		Private Shared Function IsVbaOff(Optional ByRef value As String = Nothing) As Boolean
			' Tries the machine hive before the user hive for each version-specific key; the first
			' nonzero vbaoff returns True and passes back that key's full name.
			Dim mso_xxx_Keys = New String() {String.Format("Software\Microsoft\Office\{0}\Common", xl.Version),
											 String.Format("Software\Policies\Microsoft\Office\{0}\Common", xl.Version)}
			For Each ValueName In mso_xxx_Keys
				For Each RootKey In New Microsoft.Win32.RegistryKey() {Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser}
					Using key = RootKey.OpenSubKey(ValueName)
						If key Is Nothing OrElse key.ValueCount = 0 Then Continue For
						If key.GetValueNames.Contains("vbaoff", StringComparer.OrdinalIgnoreCase) Then
							If CInt(key.GetValue("vbaoff", 0)) <> 0 Then
								value = key.Name
								Return True
							End If
						End If
					End Using
				Next
			Next
			Return False
		End Function

		Private Shared Function IsVbaInstalled() As Boolean
			' Returns True only when a vbe7 or vbe6 DLL path value under these machine keys names
			' an existing file; an error on one path moves on to the next.
			Dim keynames = New String() {"Software\Microsoft\VBA", "Software\WOW6432Node\Microsoft\VBA", "Software\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\VBA"}
			Dim valuenames = {"vbe7dllpath", "vbe6dllpath"}
			For Each keyname In keynames
				Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyname)
					If key Is Nothing OrElse key.ValueCount = 0 Then Continue For
					For Each valuename In valuenames
						Dim value = key.GetValue(valuename, "")
						If Not String.IsNullOrWhiteSpace(value) Then
							Try
								If IO.File.Exists(value) Then Return True
							Catch ex As Exception
							End Try
						End If
					Next
				End Using
			Next
			Return False
		End Function
	End Class
End Namespace
