' Holds the platform's path separators, copied from System.IO.Path at load. The invalid path and
' file name characters are stored as strings, so a character can be tested with String methods
' such as IndexOf.
Imports System.IO


Namespace filesystem

Public Module filesystem

    Public Const suffixSeperator As Char = "."c

    Public ReadOnly pathSeperator As Char = Path.PathSeparator
    Public ReadOnly altdirectorySeperator As Char = Path.AltDirectorySeparatorChar
    Public ReadOnly directorySeperator As Char = Path.DirectorySeparatorChar
    Public ReadOnly volumeSeperator As Char = Path.VolumeSeparatorChar

    Public ReadOnly invalidPathChars As String = New String(Path.GetInvalidPathChars)
    Public ReadOnly invalidFilenameChars As String = New String(Path.GetInvalidFileNameChars)


    Public Const thislevelPathMark As Char = "."c
    Public Const parentPathMark As String = ".."
End Module


End Namespace
