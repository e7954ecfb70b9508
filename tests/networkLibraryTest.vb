Imports System.Windows.Forms
Imports language.english

Public Class networkLibraryTest
    <Fact>
    Public Sub consoleStartWritesAndShellEx()
        Dim caught As Exception = Nothing
        ' The handler keeps any exception passed to it; finishmainBase in Finally pairs with this
        ' call even when a check fails.
        startmainBase(Sub(ex) caught = ex)
        Try
            Dim folder As String = newFolder()
            Dim target As String = IO.Path.Combine(folder, "shell.txt")
            ' outfileIdentify stands for the output file, so touch creates target. wait with a 10
            ' s timeout makes the check below run after the command has ended.
            ShellEx("touch " + ShellExDefault.ShellExDefault.outfileIdentify, Nothing, target, wait:=True, timeout:=10000)
            Check.True(IO.File.Exists(target))
            Dim input As IO.TextReader = Nothing
            ' initialInput opens the file as a TextReader, which the test closes itself.
            Check.True(initialInput(target, input))
            input.Close()
        Finally
            finishmainBase()
        End Try
    End Sub

    <Fact>
    Public Sub processStartCloseAndPriority()
        ' Without a name, existingInstance is False for this run; with the current process's own
        ' name, it is True.
        Check.False(existingInstance())
        Check.True(existingInstance(Process.GetCurrentProcess().ProcessName))
        Dim p As Process = Nothing
        Check.True(startprocess(p, "/bin/sleep", "30"))
        Dim first As Integer = p.Id
        ' A second startprocess on the same variable ends the first sleep, whose id then
        ' disappears, and leaves the new one running.
        Check.True(startprocess(p, "/bin/sleep", "30"))
        Check.True(eventually(Function() Not Process.GetProcesses().Any(Function(x) x.Id = first)))
        Check.False(p.HasExited)
        Dim pid As Integer = p.Id
        ' closeProcess ends the process, after which its id leaves the process list.
        closeProcess(p, 1000, False)
        Check.True(eventually(Function() Not Process.GetProcesses().Any(Function(x) x.Id = pid)))
        Check.Equal(ProcessPriorityClass.High, processPriority("HIGH"))
        ' Any unrecognised name maps to Normal.
        Check.Equal(ProcessPriorityClass.Normal, processPriority("other"))
    End Sub

    <Fact>
    Public Sub stringHelpers()
        ' The third argument True makes the comparison case-sensitive.
        Check.True(strsame("Hello", "hello", False))
        Check.False(strsame("Hello", "hello", True))
        Check.True(strcmp("abc", "abd") < 0)
        Check.True(strcmp("", "abc", False) < 0)
        Check.Equal("He", strleft("Hello", 2))
        ' strmid counts from zero: position 2 of Hello is the first l.
        Check.Equal("ll", strmid("Hello", 2, 2))
        Check.Equal("lo", strright("Hello", 2))
        Dim s As String = "a-b-c"
        ' The replacement contains the search text, yet each - becomes +- exactly once, so
        ' scanning resumes after the inserted text.
        Check.True(strrplc(s, "-", "+-"))
        Check.Equal("a+-b+-c", s)
        ' Run on a task with a 5 s wait, so replacing an empty pattern must return False promptly
        ' instead of hanging the run.
        Dim replaceEmpty As Threading.Tasks.Task(Of Boolean) = Threading.Tasks.Task.Run(Function() strrplc(s, "", "x"))
        Check.True(replaceEmpty.Wait(5000))
        Check.False(replaceEmpty.Result)
        Dim joined As String = "ab"
        ' Appending an empty string leaves ab unchanged.
        Check.Equal("ab", strncat(joined, "", 3))
        Check.Equal("AB", cstring(New Byte() {65, 66}))
        Dim shortText As String = "abc"
        ' cutstring shortens only text longer than the limit: 10 keeps abc, 2 gives ab.
        cutstring(shortText, 10)
        Check.Equal("abc", shortText)
        cutstring(shortText, 2)
        Check.Equal("ab", shortText)
        Dim v As vector(Of String) = Nothing
        ' With the last argument True, the empty field between the two commas is dropped, giving
        ' a, b, c.
        strsepar("a,b,,c", ",", v, True)
        Check.Equal(3L, v.size())
        ' kitten to sitten is one substitution, so the distance is 1 and the check sees 2.
        Check.Equal(2L, editdist("kitten", "sitten") + 1)
        Dim e As String = "tab" + vbTab + "line" + vbLf + "back\slash"
        Dim escaped As String = e
        ' transformRightSlashBack turns tab, line feed and backslash into the two-character
        ' escapes; transformRightSlash turns them back.
        transformRightSlashBack(escaped)
        Check.Equal("tab\tline\nback\\slash", escaped)
        transformRightSlash(escaped)
        Check.Equal(e, escaped)
        Dim wide As String = "ＡＢｃ１"
        ' The full-width letters become ASCII, while the full-width digit stays as it is.
        sbc.sbc2dbc(wide)
        Check.Equal("ABc１", wide)
        Check.True(isword("word"))
        Check.True(language.CJKShare.CJKShare.isCJKHanzi("中"c))
        Check.False(language.CJKShare.CJKShare.isCJKHanzi("a"c))
        ' isCJKWord needs every character to be a Hanzi, so a single Latin letter fails it.
        Check.True(language.CJKShare.CJKShare.isCJKWord("中国"))
        Check.False(language.CJKShare.CJKShare.isCJKWord("abc"))
        Check.False(language.CJKShare.CJKShare.isCJKWord("中a"))
        ' lastlines keeps the last n lines; asking for more than there are returns the whole text.
        Check.Equal("b" + vbLf + "c", lastlines("a" + vbLf + "b" + vbLf + "c", 2, 80))
        Check.Equal("a" + vbLf + "b", lastlines("a" + vbLf + "b", 5, 80))
    End Sub

    <Fact>
    Public Sub bytesMemblockPointerAndCopies()
        Dim b As New bytes(New Byte() {1, 2})
        ' += with a byte array appends to the data.
        b += New Byte() {3}
        Check.Equal(New Byte() {1, 2, 3}, b.data)
        Dim none As bytes = Nothing
        ' A Nothing bytes stays Nothing when appended to.
        Check.Null(none + New Byte() {1})
        Dim noBlock As memblock(Of Byte) = Nothing
        ' Adding a Nothing memblock returns the same object and leaves its data alone.
        Check.Same(b, b + noBlock)
        Check.Equal(New Byte() {1, 2, 3}, b.data)
        ' Clone copies the data: writing c(0) leaves b(0) at 1, and b (1,2,3) orders before c
        ' (9,2,3).
        Dim c As bytes = CType(b.Clone(), bytes)
        c(0) = 9
        Check.Equal(CByte(1), b(0))
        Check.True(b.CompareTo(c) < 0)
        Dim p As New pointer(Of String)("x")
        ' Unary + yields the pointed-to value.
        Check.Equal("x", +p)
        Dim q As pointer(Of String) = CType(p.Clone(), pointer(Of String))
        Check.True(p = q)
        ' p ^ n dereferences n levels: pp holds p, so two levels reach x.
        Check.Equal("x", p ^ 1)
        Dim pp As New pointer(Of pointer(Of String))(p)
        Check.Equal("x", pp ^ 2)
        Dim copied As vector(Of Integer) = Nothing
        Dim src As New vector(Of Integer)()
        src.push_back(5)
        ' copy fills the Nothing vector with its own copy, so the later push to src leaves copied
        ' at size 1.
        copy(copied, src)
        src.push_back(6)
        Check.Equal(1L, copied.size())
    End Sub

    <Fact>
    Public Sub binaryStreamSeeksAndReadsBack()
        Dim file As String = IO.Path.Combine(newFolder(), "b.bin")
        IO.File.WriteAllBytes(file, New Byte() {10, 11, 12, 13, 14, 15})
        Dim s As New binaryStream(file, OpenAccess.Read, OpenShare.Shared)
        Dim buff(2) As Byte
        ' Seek returns the new position: 2 from Begin lands on offset 2, which holds 12.
        Check.Equal(2L, s.Seek(2, IO.SeekOrigin.Begin))
        Check.Equal(3, s.Read(buff, 0, 3))
        Check.Equal(New Byte() {12, 13, 14}, buff)
        ' Offset 2 with End lands at 4 in this six-byte file.
        Check.Equal(4L, s.Seek(2, IO.SeekOrigin.End))
        ' Reading into buff from index 1 replaces 13 and 14 with 14 and 15.
        Check.Equal(2, s.Read(buff, 1, 2))
        Check.Equal(New Byte() {12, 14, 15}, buff)
        ' CanRead is False on this open stream, yet reading still works after seeking back to 0.
        Check.False(s.CanRead)
        Check.Equal(0L, s.Seek(0, IO.SeekOrigin.Begin))
        Check.Equal(CByte(10), New IO.BinaryReader(s).ReadByte())
        s.Close()
        Check.False(s.CanRead)
        ' A stream built with no file cannot read.
        Check.False(New binaryStream().CanRead)
    End Sub

    <Fact>
    Public Sub filesAndFolders()
        Dim folder As String = newFolder()
        Dim sub1 As String = IO.Path.Combine(folder, "a", "b")
        Check.True(createDirectory(sub1))
        ' The CRLF and the ; give readline and readuntil their stopping points.
        IO.File.WriteAllText(IO.Path.Combine(sub1, "f.txt"), "line1" + vbCrLf + "line2;rest")
        Dim copyTo As String = IO.Path.Combine(folder, "copy")
        Check.True(copyDirectory(IO.Path.Combine(folder, "a"), copyTo))
        Check.True(IO.File.Exists(IO.Path.Combine(copyTo, "b", "f.txt")))
        Check.Equal("b", directoryName(sub1))
        Check.Equal(IO.Path.Combine(folder, "a"), parentpath(sub1))
        Check.Equal("txt", filenamesuffix("f.txt"))
        Dim bad As String = "a" + ChrW(0) + "b"
        fixFileName(bad)
        Check.Equal("ab", bad)
        Using r As New IO.StreamReader(IO.Path.Combine(sub1, "f.txt"))
            Check.Equal("line1", readerHelper.readerHelper.readline(r))
            ' readuntil stops at the ; and leaves it out of the result.
            Check.Equal("line2", readerHelper.readerHelper.readuntil(r, ";"))
        End Using
        Dim bin As String = IO.Path.Combine(folder, "r.bin")
        Using w As New IO.BinaryWriter(IO.File.Create(bin))
            w.Write("key")
            w.Write(7UL)
        End Using
        Using r As New IO.BinaryReader(IO.File.OpenRead(bin))
            Dim k As String = Nothing
            Dim n As ULong
            Check.True(binaryReaderHelper.binaryReaderHelper.readString(r, k))
            Check.True(binaryReaderHelper.binaryReaderHelper.readUInt64(r, n))
            Check.Equal("key", k)
            Check.Equal(7UL, n)
            ' A read past the end returns False rather than throwing.
            Check.False(binaryReaderHelper.binaryReaderHelper.readUInt64(r, n))
        End Using
        Dim flushed As String = IO.Path.Combine(folder, "flushed.txt")
        Dim af As New autoflushFileStream(flushed, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
        af.Write(New Byte() {65, 66}, 0, 2)
        ' After Close the written bytes are in the file.
        af.Close()
        Check.Equal("AB", IO.File.ReadAllText(flushed))
        ' Deleted is Shared, so it is reset before the watcher uses it.
        Deleted = 0
        Dim w2 As New saferFileSystemWatcher()
        w2.Path = folder
        ' The changes event fires for a deletion in the watched folder.
        AddHandler w2.changes, Sub() Threading.Interlocked.Increment(Deleted)
        w2.EnableRaisingEvents = True
        IO.File.Delete(flushed)
        Check.True(eventually(Function() Deleted > 0))
        w2.Dispose()
        Check.True(deleteDirectory(copyTo))
        Check.False(IO.Directory.Exists(copyTo))
    End Sub

    Private Shared Deleted As Integer

    <Fact>
    Public Sub machineAndNetworkFacts()
        Dim a As New ipaddress("127.0.0.1", 80)
        Dim ep As Net.IPEndPoint = a
        Check.Equal(80, ep.Port)
        ' Same address with ports 80 and 81: the lower port orders first.
        Check.True(a.CompareTo(New ipaddress("127.0.0.1", 81)) < 0)
        Dim t As New tally(3)
        ' tally(3) gives True only on the third tick and counts all three.
        Check.False(t.tick())
        Check.False(t.tick())
        Check.True(t.tick())
        Check.Equal(3L, t.count())
        Dim png As String = IO.Path.Combine(newFolder(), "i.png")
        Using img As New Drawing.Bitmap(4, 3)
            graphUtils.graphUtils.saveas(img, png, Drawing.Imaging.ImageFormat.Png)
        End Using
        Using back As Drawing.Image = Drawing.Image.FromFile(png)
            Check.Equal(4, back.Width)
        End Using
    End Sub

    <Fact>
    Public Sub ctrlQPacksAsTheTerminateKey()
        Dim f As New Form()
        f.Text = "extras"
        f.Size = New Drawing.Size(420, 260)
        Dim box As New transparentRichTextBox()
        box.Text = "transparent rich text"
        box.Dock = DockStyle.Fill
        f.Controls.Add(box)
        f.Show()
        Application.DoEvents()
        ' Ctrl+Q packs as the prefix plus ^CTRL^[Q]. The key event and the control character 17
        ' both pack to it, and depacking restores Control with key Q.
        Dim packed As String = specialKeysHandle.specialKeys.prefix + "^CTRL^[Q]"
        Check.True(specialKeysHandle.isTerminateKey(New KeyEventArgs(Keys.Q Or Keys.Control)))
        Check.Equal(packed, specialKeysHandle.packSpecialKey(New KeyEventArgs(Keys.Q Or Keys.Control)))
        Check.Equal(packed, specialKeysHandle.packSpecialKeyChar(ChrW(17)))
        Dim e As KeyEventArgs = Nothing
        Check.True(specialKeysHandle.depackSpecialKey(packed, e))
        Check.True(e.Control)
        Check.Equal(Keys.Q, e.KeyCode)
        screenshot()
        f.Close()
    End Sub

    <Fact>
    Public Sub rowsSortByTheirColumnsAndDatesAdd()
        Dim rows As New List(Of vector(Of String))()
        For Each r As String() In {New String() {"b", "10"}, New String() {"a", "9"}, New String() {"c", "10"}}
            rows.Add(r)
        Next
        ' Factors -n1 then s0 sort column 1 numerically, descending, then column 0 as text. b and
        ' c tie at 10 and order by name; a at 9 comes last.
        Dim factors As vector(Of String) = New String() {"-n1", "s0"}
        Dim comparer As New vectorStringComparer(factors)
        rows.Sort(Function(x, y) comparer.Compare(x, y))
        Check.Equal({"b", "c", "a"}, rows.Select(Function(r) r(0)).ToArray())
        ' x1 has an unknown type letter and -n has no column number, so initial rejects both.
        Check.False(comparer.initial(New String() {"x1"}))
        Check.False(comparer.initial(New String() {"-n"}))
        Dim d As New adjustableDate(New Date(2020, 1, 1))
        ' Adding a Date of year 1, January 2 moves d forward; subtracting the same value returns
        ' to the starting date.
        Dim later As adjustableDate = d + New adjustableDate(New Date(1, 1, 2))
        Check.True(later.CompareTo(d) > 0)
        Check.Equal(New Date(2020, 1, 1), CType(later - New adjustableDate(New Date(1, 1, 2)), Date))
    End Sub
End Class
