Imports System.IO

<HideModuleName>
<System.Runtime.InteropServices.ComVisible(False)>
Public Module PathFunctions

    ''' <summary>
    ''' The path spelled as the file system holds it, folder by folder. Parts that don't exist, and
    ''' anything that isn't a local path, stay as given.
    ''' </summary>
    Public Function PathSystemCase(path As String) As String
        If String.IsNullOrEmpty(path) OrElse path.Contains("://") Then Return path
        Try
            If Not (File.Exists(path) OrElse Directory.Exists(path)) Then Return path
            Dim full As String = IO.Path.GetFullPath(path)
            Dim root As String = IO.Path.GetPathRoot(full)
            Dim result As String = root.ToUpperInvariant
            For Each part In full.Substring(root.Length).Split({IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
                Dim found = Directory.EnumerateFileSystemEntries(result, part).FirstOrDefault
                result = If(found, IO.Path.Combine(result, part))
            Next
            Return result
        Catch ex As Exception
            Return path
        End Try
    End Function

    ''' <summary>
    ''' Shortens a path to at most maxChars by putting "…" for folders after the root, keeping the
    ''' last part whole, e.g. "C:\…\Reports\2024\book.xlsx".
    ''' </summary>
    Public Function PathCompact(path As String, maxChars As Integer) As String
        If path Is Nothing OrElse path.Length <= maxChars Then Return path
        Dim sep As Char = If(path.Contains("\"c), "\"c, IO.Path.DirectorySeparatorChar)
        Dim parts As New List(Of String)(path.Split(sep))
        If parts.Count < 3 Then Return syELLIPSE & path.Substring(path.Length - maxChars + 1)
        ' Drop folders after the root until it fits, then the last part alone remains.
        Do While parts.Count > 2
            parts.RemoveAt(1)
            Dim s As String = parts(0) & sep & syELLIPSE & sep & String.Join(sep, parts.Skip(1))
            If s.Length <= maxChars Then Return s
        Loop
        Dim last As String = parts(parts.Count - 1)
        If last.Length + 1 >= maxChars Then Return syELLIPSE & last.Substring(last.Length - maxChars + 1)
        Return syELLIPSE & sep & last
    End Function

    ''' <summary>
    ''' Puts "~" for the user's profile folder at the start of a path.
    ''' </summary>
    Public Function ShortenUserProfile(path As String) As String
        Dim profile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        If String.IsNullOrEmpty(path) OrElse String.IsNullOrEmpty(profile) Then Return path
        If path.Equals(profile, StringComparison.OrdinalIgnoreCase) Then Return "~"
        If path.StartsWith(profile & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return "~" & path.Substring(profile.Length)
        End If
        Return path
    End Function

End Module
