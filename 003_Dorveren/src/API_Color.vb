Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps the Win32 console colour table. Each step returns 0 on success, otherwise the Win32 error
''' code of the first failing call.
''' </summary>
Class API_Color

    Public Shared Sub [Set]()
        ' This replaces the palette entries behind Gray (default text) and Black (default
        ' background). Text already on screen in those slots changes colour too.
        API_Color.SetScreenColors(Color.White, Color.DarkRed)
    End Sub

    Public Shared Sub Reset()
        ' The return code of the reset is discarded here, and so is a missing kernel32 (Mono).
        On Error Resume Next
        API_Color.ResetScreenColors()
    End Sub

    ''' <summary>
    ''' Sets the foreground and background colors of the Windows console.
    ''' </summary>
    Public Shared Function SetScreenColors(foregroundColor As Color, backgroundColor As Color) As Integer
        ' First we TRY changing the foreground color.
        Dim foregroundResult As Integer = Dorveren.API_Color.NativeMethods.SetColor(ConsoleColor.Gray, foregroundColor)

        ' If the TRY failed (returned an non-zero error value) we will exit
        ' the function by returning the error value, otherwise we will
        ' return BUT change the background color first.
        If foregroundResult <> 0 Then
            ' If the foreground step fails, the background is never attempted.
            Return foregroundResult
        Else
            ' NOW we TRY to change the background color, and return its error
            ' value.
            ' If this step fails, the foreground change has already been applied and is not
            ' undone.
            Return Dorveren.API_Color.NativeMethods.SetColor(ConsoleColor.Black, backgroundColor)
        End If
    End Function

    ''' <summary>
    ''' Performs the same task as Console.ResetColor(), except that it sets the
    ''' foreground AND background color (in order to more thoroughly reset the
    ''' console).
    ''' </summary>
    ''' <remarks>
    ''' Returns 0 if successful, otherwise the Win32 error code.
    ''' </remarks>
    Public Shared Function ResetScreenColors() As Integer
        ' First we TRY resetting the foreground color.
        Dim foregroundResult As Integer = Dorveren.API_Color.NativeMethods.SetColor(ConsoleColor.Gray, Color.Silver)

        ' If the TRY failed (returned a non-zero error value) we will exit
        ' the function by returning the error value, otherwise we will
        ' return BUT FIRST change the background color.
        If foregroundResult <> 0 Then
            Return foregroundResult
        Else
            ' NOW we TRY to reset the background color, and return its error 
            ' value.
            Return Dorveren.API_Color.NativeMethods.SetColor(ConsoleColor.Black, Color.Black)
        End If
    End Function


    ''' <summary>
    ''' Every call reads the whole screen buffer info, edits one table entry and writes it all back.
    ''' Other buffer settings are therefore rewritten with the values just read.
    ''' </summary>
    Private Class NativeMethods
        'See https://msdn.microsoft.com/en-us/library/windows/desktop/ms683167.aspx
        <StructLayout(LayoutKind.Sequential)>
        Public Structure COORD
            Public X As Short
            Public Y As Short
        End Structure

        'See https://msdn.microsoft.com/en-us/library/windows/desktop/ms686311.aspx
        <StructLayout(LayoutKind.Sequential)>
        Public Structure SMALL_RECT
            Public Left As Short
            Public Top As Short
            Public Right As Short
            Public Bottom As Short
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure COLORREF
            Public ColorDWORD As UInteger

            Public Sub New(color As Color)
                ' COLORREF packs the colour as 0x00BBGGRR with red in the low byte. For example,
                ' Color.DarkRed (139, 0, 0) becomes 0x0000008B and Color.White becomes 0x00FFFFFF.
                Me.ColorDWORD = color.R + (CType(color.G, UInteger) << 8) + (CType(color.B, UInteger) << 16)
            End Sub

            Public Sub New(r As UInteger, g As UInteger, b As UInteger)
                Me.ColorDWORD = r + (g << 8) + (b << 16)
            End Sub

            Public Function GetColor() As Color
                ' This unpacks the same 0x00BBGGRR layout. The resulting Color always has alpha
                ' 255.
                Return Color.FromArgb(CType((&HFFUI And Me.ColorDWORD), Integer), CType((&HFF00UI And Me.ColorDWORD) >> 8, Integer), CType((&HFF0000UI And Me.ColorDWORD) >> 16, Integer))
            End Function

            Public Sub SetColor(color As Color)
                Me.ColorDWORD = color.R + (CType(color.G, UInteger) << 8) + (CType(color.B, UInteger) << 16)
            End Sub
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Public Structure CONSOLE_SCREEN_BUFFER_INFO_EX
            Public cbSize As Integer
            Public dwSize As COORD
            Public dwCursorPosition As COORD
            Public wAttributes As UShort
            Public srWindow As SMALL_RECT
            Public dwMaximumWindowSize As COORD
            Public wPopupAttributes As UShort
            ''' <summary>
            ''' Boolean in a sequential structure marshals as a 4-byte Win32 BOOL. That keeps the
            ''' layout and the 96-byte size the API expects.
            ''' </summary>
            Public bFullscreenSupported As Boolean
            ''' <summary>
            ''' These 16 entries form the console colour table in index order 0 to 15. That is the
            ''' same order as the ConsoleColor values, so they must not be reordered.
            ''' </summary>
            Public black As COLORREF
            Public darkBlue As COLORREF
            Public darkGreen As COLORREF
            Public darkCyan As COLORREF
            Public darkRed As COLORREF
            Public darkMagenta As COLORREF
            Public darkYellow As COLORREF
            Public gray As COLORREF
            Public darkGray As COLORREF
            Public blue As COLORREF
            Public green As COLORREF
            Public cyan As COLORREF
            Public red As COLORREF
            Public magenta As COLORREF
            Public yellow As COLORREF
            Public white As COLORREF
        End Structure

        ' Reminder - constants are shared members
        Const STD_OUTPUT_HANDLE As Integer = -11


        <DllImport("kernel32.dll", EntryPoint:="GetStdHandle", SetLastError:=True)>
        Private Shared Function GetStdHandle(nStdHandle As Integer) As IntPtr
        End Function

        'Retrieves extended information about the specified console screen buffer. 
        'This includes extended color information about the color table. 
        <DllImport("kernel32.dll", EntryPoint:="GetConsoleScreenBufferInfoEx", SetLastError:=True)>
        Private Shared Function GetConsoleScreenBufferInfoEx(hConsoleOutput As IntPtr, ByRef csbe As CONSOLE_SCREEN_BUFFER_INFO_EX) As Boolean
        End Function

        'Sets extended information about the specified console screen buffer. 
        'This includes extended color information about the color table. 
        <DllImport("kernel32.dll", EntryPoint:="SetConsoleScreenBufferInfoEx", SetLastError:=True)>
        Private Shared Function SetConsoleScreenBufferInfoEx(hConsoleOutput As IntPtr, ByRef csbe As CONSOLE_SCREEN_BUFFER_INFO_EX) As Boolean
        End Function

        ''' <summary>
        ''' Modifies the color of a console's ConsoleColor with a System.Drawing.Color.
        ''' </summary>
        Public Shared Function SetColor(consoleColor As ConsoleColor, targetColor As System.Drawing.Color) As Integer
            ' Only R, G and B are passed on, so the alpha of targetColor is ignored.
            Return SetColor(consoleColor, New Dorveren.API_Color.NativeMethods.COLORREF(CType(targetColor.R, UInt32), CType(targetColor.G, UInt32), CType(targetColor.B, UInt32)))
        End Function

        ''' <summary>
        ''' Modify the cosole color matching the provided ConsoleColor to 
        ''' the provided COLORREF. 
        ''' </summary>
        ''' <param name="color">
        ''' Specifies which <see cref="ConsoleColor"/> to modify.
        ''' </param>
        ''' <returns>Returns 0 on success, otherwise the Win32 error code.</returns>
        ''' <remarks>
        ''' Source code from: http://www.pinvoke.net/default.aspx/kernel32.GetConsoleScreenBufferInfoEx
        ''' </remarks>
        Public Shared Function SetColor(color As System.ConsoleColor, cr As Dorveren.API_Color.NativeMethods.COLORREF)
            ' -1 is INVALID_HANDLE_VALUE, which GetStdHandle returns on failure.
            Dim hConsoleOutput As New IntPtr(-1)
            Dim hStdout As IntPtr = GetStdHandle(STD_OUTPUT_HANDLE)

            If hStdout = hConsoleOutput Then
                ' GetLastWin32Error is meaningful here only because the import declares
                ' SetLastError:=True.
                Return Marshal.GetLastWin32Error()
            End If

            Dim csbe As New Dorveren.API_Color.NativeMethods.CONSOLE_SCREEN_BUFFER_INFO_EX()
            ' The API rejects the structure unless cbSize is set before the get call. Adding,
            ' removing or resizing fields changes this value and breaks both calls.
            csbe.cbSize = Marshal.SizeOf(csbe) ' 96 = 0x60

            'Retrieves extended information about the specified console screen buffer. 
            If Not GetConsoleScreenBufferInfoEx(hStdout, csbe) Then
                Return Marshal.GetLastWin32Error()
            End If

            ' A ConsoleColor value outside 0 to 15 matches no case. The table is then written back
            ' unchanged.
            Select Case color
                Case ConsoleColor.Black
                    csbe.black = cr
                    Exit Select
                Case ConsoleColor.DarkBlue
                    csbe.darkBlue = cr
                    Exit Select
                Case ConsoleColor.DarkGreen
                    csbe.darkGreen = cr
                    Exit Select
                Case ConsoleColor.DarkCyan
                    csbe.darkCyan = cr
                    Exit Select
                Case ConsoleColor.DarkRed
                    csbe.darkRed = cr
                    Exit Select
                Case ConsoleColor.DarkMagenta
                    csbe.darkMagenta = cr
                    Exit Select
                Case ConsoleColor.DarkYellow
                    csbe.darkYellow = cr
                    Exit Select
                Case ConsoleColor.Gray
                    csbe.gray = cr
                    Exit Select
                Case ConsoleColor.DarkGray
                    csbe.darkGray = cr
                    Exit Select
                Case ConsoleColor.Blue
                    csbe.blue = cr
                    Exit Select
                Case ConsoleColor.Green
                    csbe.green = cr
                    Exit Select
                Case ConsoleColor.Cyan
                    csbe.cyan = cr
                    Exit Select
                Case ConsoleColor.Red
                    csbe.red = cr
                    Exit Select
                Case ConsoleColor.Magenta
                    csbe.magenta = cr
                    Exit Select
                Case ConsoleColor.Yellow
                    csbe.yellow = cr
                    Exit Select
                Case ConsoleColor.White
                    csbe.white = cr
                    Exit Select
            End Select

            ' GetConsoleScreenBufferInfoEx reports the window's right and bottom edges
            ' inclusively, but the set call reads them as exclusive. Without these increments,
            ' each call shrinks the window by one column and one row.
            csbe.srWindow.Bottom += 1
            csbe.srWindow.Right += 1

            'Sets extended information about the specified console screen buffer.
            If Not SetConsoleScreenBufferInfoEx(hStdout, csbe) Then
                Return Marshal.GetLastWin32Error()
            End If

            'Return 0 on success
            Return 0
        End Function
    End Class
End Class
