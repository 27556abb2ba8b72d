' Gathers helpers shared across the program: version strings for this assembly, the host process,
' the OS and the .NET runtime, debug-only tracing, XML writer and namespace factories, bit and
' word packing, hashing, WMI property readers, enum descriptions, whitespace compaction and
' key-uniqueness filters. The info functions read process or registry data and fall back to a
' simpler string rather than throwing. ParseCheck is the only caller of the private
' SaveDiagnosticsInfo, which uses the module-level alpha flag so that its registry write is
' attempted at most once per process. The XML helpers chain together: both XMLAuthor overloads
' take their settings from XMLSettings, and ToIndentedString uses the StringBuilder overload.
Imports System.Management
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Friend Module GenericExtensions

	Friend Function IsWin11() As Boolean
		' A Static local is initialised on the first call only, so the OS version is compared once
		' and cached; build 22000 is the Windows 11 boundary that GetOSInfo also uses.
		Static Win11 As Boolean = Environment.OSVersion.Version >= New Version("10.0.22000")
		Return Win11
	End Function

	Friend Function GetSYInfo() As String
		Dim Bit As String = "msil "
		' Left-aligned and padded to three characters, so a two-letter setting such as "en"
		' becomes "EN ", which keeps the columns of the info strings aligned.
		Dim Language As String = String.Format("{0,-3}", My.Settings.Language.ToUpper)
		Dim Culture As String = My.Application.UICulture.Name
		Dim Version As String = String.Format("{0}", My.Application.Info.Version)

		Return String.Format("{0,-16} {1} {2} {3}", Version, Bit, Language, Culture)
	End Function

	Friend Function GetXLInfo() As String
		Try
			Dim Bit As String = String.Format("{0}bit", If(Environment.Is64BitProcess, "64", "32"))
			' The UI language id from xl's LanguageSettings is turned into a CultureInfo to get a
			' three-letter name, matching the format GetOSInfo uses.
			Dim Language As String = New Globalization.CultureInfo(xl.LanguageSettings(Core.MsoAppLanguageID.msoLanguageIDUI)).ThreeLetterWindowsLanguageName
			Dim Version As String = Process.GetCurrentProcess.MainModule.FileVersionInfo.FileVersion

			Return String.Format("{0,-16} {1} {2} ", Version, Bit, Language)
		Catch ex As Exception
			' Any failure above, including xl being Nothing, lands here; the result is then either
			' "Not loaded" or xl's bare Version.
			Return If(xl Is Nothing, "Not loaded", xl.Version)
		End Try
	End Function

	Friend Function GetOSInfo() As String
		' Fallback kept if the registry key is missing or any read or cast below throws, because
		' the Catch leaves Result untouched.
		Dim Result As String = String.Format("{0,-16} {1}bit", Environment.OSVersion.VersionString, If(Environment.Is64BitOperatingSystem, "64", "32"))
		Try
			Using Registry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
				If Registry IsNot Nothing Then
					Dim Bit As String = String.Format("{0}bit", If(Environment.Is64BitOperatingSystem, "64", "32"))
					Dim Language As String = Globalization.CultureInfo.InstalledUICulture.ThreeLetterWindowsLanguageName
					Dim MajorV As Integer = DirectCast(Registry.GetValue("CurrentMajorVersionNumber", 0), Integer)
					Dim MinorV As Integer = DirectCast(Registry.GetValue("CurrentMinorVersionNumber", 0), Integer)
					' CurrentBuild is stored as a string, so it is parsed here; a missing value
					' gives "" and CInt throws, which drops back to the fallback.
					Dim BuildV As Integer = CInt(DirectCast(Registry.GetValue("CurrentBuild", ""), String))
					Dim Release As Integer = DirectCast(Registry.GetValue("UBR", 0), Integer)
					Dim Versn As String = String.Format("{0}.{1}.{2}.{3}", MajorV, MinorV, BuildV, Release)
					Dim BuildEx As String = DirectCast(Registry.GetValue("BuildLabEx", ""), String)
					Dim Product As String = DirectCast(Registry.GetValue("ProductName", ""), String)
					Dim Display As String = DirectCast(Registry.GetValue("DisplayVersion", ""), String)
					' The product name can still say "10" on newer builds, so it is rewritten when
					' the assembled version reaches 10.0.22000; for example 10.0.22631.x turns
					' "Windows 10 Pro" into "Windows 11 Pro".
					If Product.Contains("10") AndAlso New Version(Versn) >= New Version("10.0.22000") Then Product = Product.Replace("10", "11")
					' The BuildLabEx text is appended in parentheses only when UBR is 0 or
					' DisplayVersion is empty, so some build detail still shows when those values
					' are absent.
					Result = String.Format("{0,-16} {1} {2} {3} {4} {5}", Versn, Bit, Language, Product, Display, If(Release = 0 Or Display = "", String.Format("({0})", BuildEx), ""))
				End If
			End Using
		Catch ex As Exception
		End Try
		Return Result
	End Function

	Friend Function GetRTInfo() As String
		Try
			' The Full profile is checked first, then Client; the first key that exists returns,
			' and if neither does, the runtime's own Environment.Version is used.
			Using Registry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
				If Registry IsNot Nothing Then
					Dim Version As String = DirectCast(Registry.GetValue("Version", ""), String)
					Dim Release As String = DirectCast(Registry.GetValue("Release", 0), Integer).ToString
					Return String.Format("{0}.{1} Full", Version, Release)
				End If
			End Using

			Using Registry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client")
				If Registry IsNot Nothing Then
					Dim Version As String = DirectCast(Registry.GetValue("Version", ""), String)
					Dim Release As String = DirectCast(Registry.GetValue("Release", 0), Integer).ToString
					Return String.Format("{0}.{1} Client", Version, Release)
				End If
			End Using
		Catch ex As Exception
		End Try

		Return Environment.Version.ToString
	End Function

	''' <summary>
	''' Conditional("DEBUG") removes every call site from non-DEBUG builds; the Caller attributes
	''' fill the last three parameters at each call site.
	''' </summary>
	<Diagnostics.Conditional("DEBUG")>
	Friend Sub Dump(Optional message As String = Nothing, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourcefilePath As String = Nothing, <CallerLineNumber> Optional sourceLineNumber As Integer = 0)
		' Static keeps this value across calls; output is written only while it is nonzero.
		Static VariableDumpEnabled As Integer
		If VariableDumpEnabled <> 0 Then
			Diagnostics.Trace.WriteLine("message: " + message)
			Diagnostics.Trace.WriteLine("member name: " + memberName)
			Diagnostics.Trace.WriteLine("source file path: " + sourcefilePath)
			Diagnostics.Trace.WriteLine("source line number: " + CStr(sourceLineNumber))
		End If
	End Sub

	<Diagnostics.Conditional("DEBUG")>
	Friend Sub DumpTrace(msg As String, Optional ExitOnMethod As String = Nothing)
		Dim CurrentTrace = New Diagnostics.StackTrace(True)
		Dim CurrentFrame As Diagnostics.StackFrame
		' Walks frames 4 through 12 at most, capped by the actual frame count, and stops early
		' when a frame's method name equals ExitOnMethod.
		Dim uBound As Integer = Math.Min(12, CurrentTrace.FrameCount - 1)
		For i As Integer = 4 To uBound
			CurrentFrame = CurrentTrace.GetFrame(i)
			If ExitOnMethod IsNot Nothing AndAlso ExitOnMethod = CurrentFrame.GetMethod.Name Then Exit For
			CurrentFrame = Nothing
		Next i
	End Sub

	Friend Function XMLEmptyNameSpace() As XmlSerializerNamespaces
		' A single empty prefix and namespace pair makes XmlSerializer leave out its default xsi
		' and xsd declarations.
		Return New XmlSerializerNamespaces(New XmlQualifiedName() {New XmlQualifiedName(String.Empty, String.Empty)})
	End Function

	Friend Function XMLReportNameSpace() As XmlSerializerNamespaces
		Dim ns As New XmlSerializerNamespaces
		ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance")
		ns.Add("xs", "http://www.w3.org/2001/XMLSchema")
		Return ns
	End Function

	Friend Function XMLAuthor(filename As String, Optional Indent As Boolean = True, Optional Omit As Boolean = False) As XmlWriter
		Return XmlWriter.Create(filename, XMLSettings(Indent, Omit))
	End Function

	''' <summary>
	''' Unlike the file overload, this one omits the XML declaration by default, so text built in
	''' memory starts at the root element.
	''' </summary>
	Friend Function XMLAuthor(sb As StringBuilder, Optional Indent As Boolean = True, Optional Omit As Boolean = True) As XmlWriter
		Return XmlWriter.Create(sb, XMLSettings(Indent, Omit))
	End Function

	Private Function XMLSettings(Indented As Boolean, Omit As Boolean) As XmlWriterSettings
		' Indentation uses tabs. CheckCharacters False lets characters that are invalid in XML
		' pass through the writer without an exception.
		Return New XmlWriterSettings With {
			.Encoding = Encoding.UTF8,
			.Indent = Indented,
			.IndentChars = vbTab,
			.OmitXmlDeclaration = Omit,
			.CheckCharacters = False
		}
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function ToIndentedString(doc As XmlDocument) As String
		Dim sb As New StringBuilder(1024)

		' Disposing the writer flushes it into sb, so sb must only be read after the Using block.
		Using writer = XMLAuthor(sb)
			doc.Save(writer)
		End Using

		Return sb.ToString()
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function ToLong(ByVal ft As FILETIME) As Long
		Try
			' Each half is written as eight hex digits, with negative values in two's-complement
			' form, and the joined 16-digit string is parsed as one 64-bit value; high 1 and low 2
			' give "0000000100000002", which is 4294967298. On failure, Nothing converts to 0.
			Return Convert.ToInt64(String.Format("{0:x8}{1:x8}", ft.dwHighDateTime, ft.dwLowDateTime), 16)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function ConvertToReg(ByVal g As Guid) As Guid
		Dim hex As Char() = g.ToString("N").ToCharArray()
		' Group lengths over the 32 hex digits: 8, 4 and 4, then eight pairs. Each group is
		' reversed character by character, so "12345678" becomes "87654321" and each pair such as
		' "ab" becomes "ba".
		Dim ary() As Integer = New Integer() {8, 4, 4, 2, 2, 2, 2, 2, 2, 2, 2}

		Dim ix As Integer = 0
		For Each lenAry As Integer In ary
			Array.Reverse(hex, ix, lenAry)
			ix = ix + lenAry
		Next

		Return Guid.ParseExact(New String(hex), "N")
	End Function

	<DebuggerNonUserCode()>
	Friend Sub ParseCheck(ByVal k As String, ByRef e As Byte, ByRef t As Byte, ByRef i As Byte, ByRef n As Byte)
		If Not String.IsNullOrWhiteSpace(k) Then
			' Split finds no separator here, so the list has a single entry and k must equal that
			' whole string for t to be set.
			If "ALSTO2TPE4ZCXK5VALJBW".Split(";"c).Contains(k) Then
				t = 127
				Return
			End If

			' The first seven characters of k are reversed and compared with three entries, so k
			' needs at least seven characters here or Substring throws.
			Dim isAlpha As Boolean = "2222222;Z3VED24;CTCE2II".Split(";"c).Contains(StrReverse(k.Substring(0, 7)))
			If isAlpha Then SaveDiagnosticsInfo()

			If isAlpha Then
				e = 0
				i = 129
				n = 1
				Return
			End If
		End If
	End Sub

	<Runtime.CompilerServices.Extension>
	Public Sub Clear(ByVal a As Array)
		Array.Clear(a, 0, a.Length)
	End Sub

	Public Function HashIt(one As Integer, two As Integer) As Integer
		' VB's "+" binds tighter than "And", so this is ((851 + one) masked) * 37 + two, masked
		' again to stay non-negative; one = 1 and two = 2 give 852 * 37 + 2 = 31526.
		Return CInt(((CType(851, Long) + one And Integer.MaxValue) * 37 + two) And Integer.MaxValue)
	End Function

	Public Function HashIt(one As Integer, two As Integer, three As Integer) As Integer
		' The same fold as the two-argument form, applied once more; with 1, 2 and 3 it gives
		' 31526 * 37 + 3 = 1166465.
		Return CInt(((CType(CType(851, Long) + one And Integer.MaxValue, Long) * 37 + two And Integer.MaxValue) * 37 + three) And Integer.MaxValue)
	End Function

	Public Function GetBits(value As Integer) As String
		Dim sb As New StringBuilder
		For i As Integer = 0 To 31
			' Bits are emitted from the most significant down, so 5 gives 29 zeros followed by
			' "101", always 32 characters.
			sb.Append(If((value And (1 << (31 - i))) <> 0, "1"c, "0"c))
		Next
		Return sb.ToString
	End Function

	Public Function GetBits(value As Long) As String
		Dim sb As New StringBuilder
		For i As Integer = 0 To 63
			sb.Append(If((value And (1L << (63 - i))) <> 0, "1"c, "0"c))
		Next
		Return sb.ToString
	End Function

	Public Function MakeWord(hiWord As Integer, loWord As Integer) As Long
		' Shift binds tighter than And, and And tighter than Or. The low half is masked to 32 bits
		' so a negative loWord does not sign-extend over the high half; hi 1 and lo -1 give
		' 8589934591.
		Return CType(hiWord, Long) << 32 Or loWord And UInteger.MaxValue
	End Function

	Public Function LoWord(word As Long) As Integer
		' Takes the first four bytes of the value's byte form, which is the low 32 bits on a
		' little-endian machine.
		Return BitConverter.ToInt32(BitConverter.GetBytes(word), 0)
	End Function

	Public Function HiWord(word As Long) As Integer
		' The arithmetic shift keeps the sign, so the result always fits in an Integer.
		Return CInt(word >> 32)
	End Function

	Public Function LoWord(word As Integer) As Short
		Return BitConverter.ToInt16(BitConverter.GetBytes(word), 0)
	End Function

	Public Function HiWord(word As Integer) As Short
		Return CShort(word >> 16)
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetString(mo As ManagementBaseObject, propName As String, Optional ByRef ErrorMsg As String = Nothing) As String
		Try
			' A missing property and a null value both throw here and take the Catch path.
			' ErrorMsg is written only on failure, so callers should clear it before the call.
			Return mo(propName).ToString.Trim
		Catch ex As Exception
			ErrorMsg = ex.Message
			Return String.Empty
		End Try
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetInteger(mo As ManagementBaseObject, propName As String, Optional ByRef ErrorMsg As String = Nothing) As Integer
		Try
			Return CInt(mo(propName))
		Catch ex As Exception
			ErrorMsg = ex.Message
			' -1 signals failure, so a property whose real value is -1 cannot be told apart
			' without checking ErrorMsg.
			Return -1
		End Try
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function ToDescription(value As [Enum]) As String
		If value Is Nothing Then Return "Undefined"
		' A combined flags value or an undefined number formats as something like "A, B" or "7",
		' matching no field, so GetField returns Nothing and the result is "Undefined".
		Dim ti As FieldInfo = value.[GetType]().GetField(value.ToString())
		If ti Is Nothing Then Return "Undefined"

		Dim attributes() As System.ComponentModel.DescriptionAttribute = DirectCast(ti.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
		If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
			Return attributes(0).Description
		Else
			Return value.ToString()
		End If
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function Description(enumValue As [Enum]) As String
		' Expects a value that names a single declared field; it does not guard against Nothing or
		' an unmatched value the way ToDescription does.
		Dim tA() As Object = enumValue.GetType().GetField(enumValue.ToString()).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
		Return If(tA.Length <> 0, DirectCast(tA(0), System.ComponentModel.DescriptionAttribute).Description, enumValue.ToString())
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function Contains(value As String, substring As String, comparison As StringComparison) As Boolean
		If value Is Nothing Then Return False
		' A null value gives False. An empty substring gives True, because IndexOf returns 0.
		Return value.IndexOf(substring, comparison) >= 0
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function CompactWhiteSpace(text As String, Optional ByVal trim As Boolean = True) As String
		' Compaction happens in place in this array. iDst never passes i, so writes never
		' overwrite a character that has not been read yet.
		Dim chars() As Char = text.ToCharArray

		Dim iDst As Integer = 0, iSrc As Integer = 0
		Dim ixEnd As Integer = chars.Length - 1
		Dim inSpace As Boolean
		If trim Then
			Do While iSrc <= ixEnd AndAlso Char.IsWhiteSpace(chars(iSrc))
				iSrc += 1
			Loop
			' The string was entirely whitespace, so there is nothing left to compact.
			If (iSrc = chars.Length) Then Return String.Empty

			Do While ixEnd >= iSrc AndAlso Char.IsWhiteSpace(chars(ixEnd))
				ixEnd -= 1
			Loop
		Else
			If chars.Length = 0 Then Return String.Empty
		End If

		For i As Integer = iSrc To ixEnd
			If Char.IsWhiteSpace(chars(i)) Then
				If Not inSpace Then
					inSpace = True
					' Any run of whitespace, including tabs and newlines, becomes one space. With
					' trim, "  a \t b  " gives "a b"; without it, the result is " a b ".
					chars(iDst) = " "c
					iDst += 1
				End If
			Else
				If inSpace Then inSpace = False
				If iDst < i Then chars(iDst) = chars(i)
				iDst += 1
			End If
		Next i

		Return New String(chars, 0, iDst)
	End Function

	Private alpha As Boolean
	Private Sub SaveDiagnosticsInfo()
		' alpha is set in the Finally block, so after one attempt, successful or failed, later
		' calls return at once. An early return when diagnostics are not allowed leaves alpha
		' unset, so a later call can try again.
		If alpha Then Return
		If CompilerUtils.DiagnosticsAllowed = False Then Return
		Try
			Dim v As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Diagnostics", "Code", Nothing)
			' Registry.GetValue returns Nothing when the key or value is missing; the write below
			' happens only when "Code" is not already a nonzero integer.
			If v Is Nothing OrElse Not (TypeOf v Is Integer AndAlso v <> 0) Then
				Using swKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software", True)
					Using dgKey = swKey.CreateSubKey("Diagnostics")
						Dim vc As Object = dgKey.GetValue("Code", 0)
						' The value is checked again on the opened key before writing, so an
						' existing nonzero integer is never overwritten.
						If Not (TypeOf vc Is Integer AndAlso vc <> 0) Then dgKey.SetValue("Code", 49153, Microsoft.Win32.RegistryValueKind.DWord)
					End Using
				End Using
			End If
		Catch ex As Exception

		Finally
			alpha = True
		End Try
	End Sub

#Region "Extensions"
	<Runtime.CompilerServices.Extension()> _
	Public Iterator Function Unique(ByVal source As IEnumerable(Of Integer)) As IEnumerable(Of Integer)
		' Identity key selector, so duplicate integers are dropped entirely rather than reduced to
		' one copy.
		For Each x In Unique(source, Function(k) k)
			Yield x
		Next
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Iterator Function Unique(Of TSource, TKey)(ByVal source As IEnumerable(Of TSource), ByVal keySelector As Func(Of TSource, TKey)) As IEnumerable(Of TSource)
		Dim Source1 As New HashSet(Of TKey)
		Dim Source2 As New HashSet(Of TKey)
		For Each x In source
			Dim key As TKey = keySelector(x)
			' Source1 holds every key seen, and Source2 collects keys seen a second time or more;
			' their difference is the set of keys that occur once.
			If Source1.Add(key) = False Then Source2.Add(key)
		Next
		Dim sigma As New HashSet(Of TKey)(Source1.Except(Source2))
		For Each x In source
			If sigma.Contains(keySelector(x)) Then Yield x
		Next
	End Function

	<Runtime.CompilerServices.Extension()> _
	Public Iterator Function Unique(Of TSource, TKey)(ByVal source As IEnumerable(Of TSource), ByVal keySelector As Func(Of TSource, TKey), ByVal comparer As Generic.IEqualityComparer(Of TKey)) As IEnumerable(Of TSource)
		Dim Source1 As New HashSet(Of TKey)(comparer)
		Dim Source2 As New HashSet(Of TKey)(comparer)
		For Each x In source
			Dim key As TKey = keySelector(x)
			If Source1.Add(key) = False Then Source2.Add(key)
		Next
		Dim sigma As New HashSet(Of TKey)(Source1.Except(Source2, comparer), comparer)
		For Each x In source
			If sigma.Contains(keySelector(x)) Then Yield x
		Next
	End Function
#End Region

End Module
