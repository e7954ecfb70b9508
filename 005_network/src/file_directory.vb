' Works with directories and paths. createDirectory, copyDirectory and deleteDirectory retry each
' file-system call up to a limit. On lasting failure they log an exclamation through raiseError
' and go on with the remaining items, returning False at the end. Copy and delete recurse into
' subdirectories. The remaining functions build full paths, cut out the parent or last path
' segment, find a suffix after the last dot, check characters against the lists in filesystem, and
' call the Windows short-path API.
Imports System.IO
Imports errorHandle

Public Module file_directory

    Public Function createDirectory(ByVal src As String,
           Optional ByVal retrytimes As Integer = 256) As Boolean
        If Not Directory.Exists(src) Then
            Dim ret As Integer
            ' When every attempt fails, the For variable ends at retrytimes + 1, which the next
            ' test detects. There is no pause between attempts here, and a retrytimes of 0 reports
            ' failure at once.
            For ret = 1 To retrytimes
                Try
                    Directory.CreateDirectory(src)
                    Exit For
                Catch
                End Try
            Next
            If ret > retrytimes Then
                raiseError("cannot create directory " + src + ".", errorHandle.errorType.exclamation)
                Return False
            End If
        End If
        Return True
    End Function

    Public Function copyDirectory(ByVal src As String,
            ByVal dest As String,
            Optional ByVal ignore_empty_directory As Boolean = False,
            Optional ByVal retryTimes As Integer = 256,
            Optional ByVal overwrite As Boolean = True) As Boolean
        If Not Directory.Exists(src) Then
            Return False
        End If
        Dim names As String() = Nothing
        Dim dirs As String() = Nothing
        Dim iter As Integer
        Dim iterBound As Integer
        Dim ret As Boolean = True

        names = Directory.GetFiles(src)
        dirs = Directory.GetDirectories(src)
        ' Only a directory with no files and no subdirectories at all is skipped; one that holds
        ' only empty subdirectories is still created.
        If dirs.Length = 0 AndAlso names.Length = 0 AndAlso ignore_empty_directory Then
            'no need to creat empty directory.
            Return True
        End If

        ' Uses createDirectory's default retry count, not retryTimes.
        If Not createDirectory(dest) Then
            raiseError("cannot create directory " + dest + ", copy failed.", errorHandle.errorType.exclamation)
            Return False
        End If
        'copy files.
        For iter = 0 To names.Length - 1
            ' Each file gets its own attempts, with [base].sleep(16) between them; one failed file
            ' marks the result False but does not stop the rest.
            For iterBound = 1 To retryTimes
                Try
                    File.Copy(names(iter), Path.Combine(dest, Path.GetFileName(names(iter))), overwrite)
                    Exit For
                Catch
                    [base].sleep(16)
                End Try
            Next
            If iterBound > retryTimes Then
                raiseError("cannot copy file " + names(iter) + " from " + src + " to " + dest, errorHandle.errorType.exclamation)
                ret = False
            End If
        Next

        'recursive all sub-folder.
        For iter = 0 To dirs.Length - 1
            ' The target keeps the part of the subdirectory path after src. For example, src
            ' "C:\a" and subdirectory "C:\a\b" give dest + "\b".
            If Not copyDirectory(dirs(iter), dest + strmid(dirs(iter), strlen(src), -1), ignore_empty_directory, retryTimes, overwrite) Then
                ret = False
            End If
        Next

        Return ret
    End Function

    Public Function deleteDirectory(ByVal src As String,
            Optional ByVal retryTimes As Integer = 256) As Boolean
        ' A directory that does not exist counts as already deleted.
        If Not Directory.Exists(src) Then
            Return True
        End If
        Dim names As String() = Nothing
        Dim dirs As String() = Nothing
        Dim iter As Integer
        Dim iterBound As Integer
        Dim ret As Boolean = True

        names = Directory.GetFiles(src)
        dirs = Directory.GetDirectories(src)

        'delete files.
        For iter = 0 To names.Length - 1
            For iterBound = 1 To retryTimes
                Try
                    File.Delete(names(iter))
                    Exit For
                Catch
                    [base].sleep(16)
                End Try
            Next
            If iterBound > retryTimes Then
                raiseError("cannot delete file " + names(iter), errorHandle.errorType.exclamation)
                ret = False
            End If
        Next

        'recursive all sub-folder.
        For iter = 0 To dirs.Length - 1
            ' The recursive call uses the default retry count, not retryTimes.
            If Not deleteDirectory(dirs(iter)) Then
                ret = False
            End If
        Next

        ' The directory is removed only when all its contents were removed, since Directory.Delete
        ' without the recursive flag fails on a directory that is not empty.
        If ret Then
            For iterBound = 1 To retryTimes
                Try
                    Directory.Delete(src)
                    Exit For
                Catch
                End Try
            Next
            If iterBound > retryTimes Then
                raiseError("cannot delete directory " + src, errorHandle.errorType.exclamation)
                ret = False
            End If
        End If

        Return ret
    End Function


    '函数名：fullpath
    '功  能：获取文件或者文件夹的完全路径.
    '返回值：文件或者文件夹的完全路径
    Public Function fullpath(ByVal src As String) As String
        ' Rooted paths are returned as given, without normalising; relative ones are resolved
        ' against the current directory. On failure a warning is logged and src comes back
        ' unchanged.
        If Not Path.IsPathRooted(src) Then
            Try
                Return Path.GetFullPath(src)
            Catch ex As Exception
                raiseError("cannot get full path for " + src + ", ignore and return src, message " + ex.Message, errorHandle.errorType.warning)
                Return src
            End Try
        Else
            Return src
        End If
    End Function

    Public Function getfullpath(ByVal src As String) As String
        Return fullpath(src)
    End Function

    Public Function getparentpath(ByVal src As String) As String
        Return parentpath(src)
    End Function

    '函数名：parentpath
    '功  能：获取上层路径，' C:\temp  -> 返回 C:
    '       ' C:\        -> 返回 C:
    '       ' C:         -> 返回 C:
    '参  数：
    '       src         检查的文件\文件夹名称
    Public Function parentpath(ByVal src As String) As String
        ' Works on the full path, so a relative name gives its parent under the current directory.
        ' "C:\" gives "C:" because the last separator is at index 2.
        src = fullpath(src)
        Dim pos As Integer
        pos = src.LastIndexOf(Path.DirectorySeparatorChar)
        If pos <> -1 Then
            Return strleft(src, pos)
        Else
            Return src
        End If
    End Function

    Public Function thislevelname(ByVal src As String) As String
        src = fullpath(src)
        ' Returns the text after the last separator: "C:\temp\x.txt" gives "x.txt", and "C:\"
        ' gives "".
        Dim pos As Integer = src.LastIndexOf(Path.DirectorySeparatorChar)
        If pos <> -1 Then
            Return strmid(src, pos + 1, -1)
        Else
            Return src
        End If
    End Function

    Public Function directoryName(ByVal src As String) As String
        Return thislevelname(src)
    End Function

    Public Function getdirectoryName(ByVal src As String) As String
        Return directoryName(src)
    End Function

    Public Function filename(ByVal src As String) As String
        Return thislevelname(src)
    End Function

    Public Function getfilename(ByVal src As String) As String
        Return filename(src)
    End Function


    Public Function invalidPathChar(ByVal c As Char) As Boolean
        Return filesystem.invalidPathChars.IndexOf(c) <> -1
    End Function

    Public Function invalidFilenameChar(ByVal c As Char) As Boolean
        Return filesystem.invalidFilenameChars.IndexOf(c) <> -1
    End Function

    Public Function containsInvalidPathChar(ByVal s As String) As Boolean
        Dim iter As Long
        For iter = 0 To strlen(s) - 1
            If invalidPathChar(s.Chars(iter)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function containsInvalidFilenameChar(ByVal s As String) As Boolean
        Dim iter As Long
        For iter = 0 To strlen(s) - 1
            If invalidFilenameChar(s.Chars(iter)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function filenamesuffix(ByVal filename As String) As String
        Dim pos As Integer
        ' Only the last dot counts, so "a.tar.gz" gives "gz", and a name with no dot gives "".
        pos = filename.LastIndexOf("."c)
        If pos = -1 Then
            Return ""
        Else
            Return strmid(filename, pos + 1, -1)
        End If
    End Function

    Public Function GetShortPathNameEx(ByVal longname As String,
            ByRef shortname As String) As Boolean
        Dim ps As New System.Text.StringBuilder(260)
        ' The buffer holds 260 characters, and success is judged only by a return value above
        ' zero.
        If (winapi.GetShortPathName(longname, ps, ps.Capacity) > 0) Then
            shortname = ps.ToString()
            Return True
        End If
        Return False
    End Function
End Module
