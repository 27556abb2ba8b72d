' Adds a ToRECT extension that builds a NativeMethods.RECT from a System.Drawing.Rectangle.
Imports System.Windows
Imports System.Drawing
Module NativeExtensions

    <System.Runtime.CompilerServices.Extension> Public Function ToRECT(ByVal rect As Rectangle) As NativeMethods.RECT
        Return New NativeMethods.RECT(rect)
    End Function

End Module
