' Converts and measures rectangles, points and sizes across three forms: native RECT and PT, WPF
' Rect, Point and Size, and System.Drawing Rectangle, Point and Size. A native RECT holds four
' edges, while WPF and Drawing rectangles hold an origin plus width and height, so each conversion
' works out the missing pair. Scaling is done in WPF doubles, and conversions back to integer
' types round through CInt. ToDesc turns any of the three rectangle kinds into a fixed-width line
' for logs.
Imports System.Windows

Friend Module SizingExtensions
#Region "Factory Methods"

    <System.Runtime.CompilerServices.Extension()>
    Public Function Scaled(rc As NativeMethods.RECT, fx As Double) As NativeMethods.RECT
        ' Round trip through a WPF Rect: RECT(10,20,110,70) becomes Rect(10,20,100,50), scaling by
        ' 1.5 gives (15,30,150,75), and the result is RECT(15,30,165,105), so the origin moves as
        ' well as the size.
        Return CastAsNative(Scaled(CastAs(rc), fx))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Scaled(rc As Rect, fx As Double) As Rect
        ' Rect is a structure passed by value, so Scale changes only this copy, and it multiplies
        ' the location as well as the width and height.
        rc.Scale(fx, fx)

        Return rc
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Scaled(sz As Size, fx As Double) As Size
        ' A Size has no position, so it is placed at the origin, scaled, and only the size is read
        ' back; 100x50 at 1.5 gives 150x75.
        Dim rc As New Rect(sz)
        rc.Scale(fx, fx)

        Return rc.Size
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function TopLeft(wp As NativeMethods.WINDOWPLACEMENT) As NativeMethods.PT
        ' Uses the normal (restored) position, so the corner does not depend on whether the window
        ' is minimized or maximized.
        Return New NativeMethods.PT(wp.normalPosition.Left, wp.normalPosition.Top)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function TopLeft(rc As NativeMethods.RECT) As NativeMethods.PT
        Return New NativeMethods.PT(rc.Left, rc.Top)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function BottomRight(rc As NativeMethods.RECT) As NativeMethods.PT
        Return New NativeMethods.PT(rc.Right, rc.Bottom)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Width(rc As NativeMethods.RECT) As Integer
        Return rc.Right - rc.Left
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Height(rc As NativeMethods.RECT) As Integer
        Return rc.Bottom - rc.Top
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Center(rc As NativeMethods.RECT) As NativeMethods.PT
        ' Integer division truncates, so Left 0 and Right 5 give X 2, whereas Centre on a WPF Rect
        ' would give 2.5.
        Return New NativeMethods.PT((rc.Left + rc.Right) \ 2, (rc.Top + rc.Bottom) \ 2)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEmpty(rc As NativeMethods.RECT) As Boolean
        ' Empty only when all four coordinates are zero; a zero-width rectangle at 100,100 does
        ' not count as empty.
        Return rc.Left = 0 AndAlso rc.Top = 0 AndAlso rc.Right = 0 AndAlso rc.Bottom = 0
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(rc As NativeMethods.RECT) As Rect
        ' Edges become origin plus size: RECT(10,20,110,70) gives a Rect at 10,20 sized 100x50.
        Return New Rect(CDbl(rc.Left), CDbl(rc.Top), CDbl(rc.Right - rc.Left), CDbl(rc.Bottom - rc.Top))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsDrw(rc As NativeMethods.RECT) As Drawing.Rectangle
        Return New Drawing.Rectangle(rc.Left, rc.Top, rc.Right - rc.Left, rc.Bottom - rc.Top)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(pt As NativeMethods.PT) As Point
        Return New Point(CDbl(pt.X), CDbl(pt.Y))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsDrw(pt As NativeMethods.PT) As Drawing.Point
        Return New Drawing.Point(pt.X, pt.Y)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(pt As Point) As Drawing.Point
        ' CInt rounds to the nearest integer with ties to even, so 2.5 becomes 2 and 3.5 becomes
        ' 4; the same holds for every double-to-integer cast below.
        Return New Drawing.Point(CInt(pt.X), CInt(pt.Y))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsNative(pt As Point) As NativeMethods.PT
        Return New NativeMethods.PT(CInt(pt.X), CInt(pt.Y))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(pt As Drawing.Point) As Point
        Return New Point(CDbl(pt.X), CDbl(pt.Y))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsNative(pt As Drawing.Point) As NativeMethods.PT
        Return New NativeMethods.PT(pt.X, pt.Y)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(sz As Size) As Drawing.Size
        Return New Drawing.Size(CInt(sz.Width), CInt(sz.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsNative(sz As Size) As NativeMethods.PT
        ' Width goes into X and Height into Y, so the point carries a size rather than a position.
        Return New NativeMethods.PT(CInt(sz.Width), CInt(sz.Height))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(rc As Rect) As Drawing.Rectangle
        Return New Drawing.Rectangle(CInt(rc.Left), CInt(rc.Top), CInt(rc.Width), CInt(rc.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsNative(rc As Rect) As NativeMethods.RECT
        ' Reads the Right and Bottom edges because the native constructor takes edges, not width
        ' and height.
        Return New NativeMethods.RECT(CInt(rc.Left), CInt(rc.Top), CInt(rc.Right), CInt(rc.Bottom))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Centre(rc As Rect) As Point
        Return New Point(rc.Left + rc.Width / 2, rc.Top + rc.Height / 2)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(sz As Drawing.Size) As Size
        Return New Size(CDbl(sz.Width), CDbl(sz.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAs(rc As Drawing.Rectangle) As Rect
        Return New Rect(CDbl(rc.Left), CDbl(rc.Top), CDbl(rc.Width), CDbl(rc.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CastAsNative(rc As Drawing.Rectangle) As NativeMethods.RECT
        Return New NativeMethods.RECT(rc.Left, rc.Top, rc.Right, rc.Bottom)
    End Function

#End Region
#Region "Utility Methods"

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDesc(rc As Rect) As String
        ' F0 rounds fractions away in the text only; each field is right-aligned in five
        ' characters except the height, which is left-aligned so the closing parenthesis follows
        ' it directly.
        ToDesc = $"{rc.Left,5:F0},{rc.Top,5:F0},{rc.Right,5:F0},{rc.Bottom,5:F0} ({rc.Width,5:F0}x{rc.Height,-5:F0})"
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDesc(rc As Drawing.Rectangle) As String
        ToDesc = $"{rc.Left,5},{rc.Top,5},{rc.Right,5},{rc.Bottom,5} ({rc.Width,5}x{rc.Height,-5})"
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDesc(rc As NativeMethods.RECT) As String
        ToDesc = $"{rc.Left,5},{rc.Top,5},{rc.Right,5},{rc.Bottom,5} ({rc.Width,5}x{rc.Height,-5})"
    End Function

#End Region

End Module
