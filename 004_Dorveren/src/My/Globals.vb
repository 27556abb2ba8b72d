' Gives shared shortcuts to the application instance and its Excel object. It also reports
' progress to both the application and Excel's status bar, pumping window messages after each
' update so the text shows during long work.
Namespace My
	<Global.Microsoft.VisualBasic.HideModuleName, Global.System.Runtime.InteropServices.ComVisible(False)>
	Friend Module Globals

		''' <summary>
		''' Maps each separator token to itself as a lookup set; a duplicate token would make
		''' ToDictionary throw.
		''' </summary>
		Friend intlSeps As Dictionary(Of String, String) = ". , ; ( ) R C [ ] { }".Split(" "c).ToDictionary(Function(e) e)

		Public ReadOnly Property sy As Application
			<Diagnostics.DebuggerStepThrough>
			Get
				Return Global.Dorveren.Application.Instance
			End Get
		End Property

		Public ReadOnly Property xl As Microsoft.Office.Interop.Excel.Application
			<Diagnostics.DebuggerStepThrough>
			Get
				Return sy.ExcelInstance
			End Get
		End Property

		Friend Sub Status(Optional stage As String = Nothing, Optional sheet As String = Nothing, Optional diff As Integer = -1, Optional done As Integer = -1)
			' The first true case wins: without Excel nothing is reported, and otherwise the
			' detail grows with each supplied argument. For example, diff 1234 prints as 1,234
			' right-aligned in seven characters under en-US grouping.
			Select Case True
				Case xl Is Nothing
				Case stage Is Nothing
					sy.SetStatus(Nothing, Nothing, Nothing)
					xl.StatusBar = False
					System.Windows.Forms.Application.DoEvents()
				Case sheet Is Nothing
					sy.SetStatus(stage, Nothing, Nothing)
					xl.StatusBar = $"{stage}"
					System.Windows.Forms.Application.DoEvents()
				Case diff = -1 AndAlso done = -1
					sy.SetStatus(String.Format("{0,-24}:{1}", stage, sheet), Nothing, Nothing)
					xl.StatusBar = String.Format("{0,-24}:{1}", stage, sheet)
					System.Windows.Forms.Application.DoEvents()
				Case Else
					sy.SetStatus(String.Format("{0,-24}:{1}", stage, sheet), diff, done)
					xl.StatusBar = String.Format("{0,-24}:{1,-24}{2,7:N0}/{3,9:N0}", stage, sheet, diff, done)
					System.Windows.Forms.Application.DoEvents()
			End Select
		End Sub

	End Module
End Namespace
