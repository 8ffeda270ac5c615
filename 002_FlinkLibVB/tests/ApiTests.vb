' One class, so one collection: the stand-in reads FLINK_TERMINAL and keeps state per process.
Public Class ApiTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test gets its own GUID-named root, empty
    ''' folders and freshly opened handle.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "flk" & Guid.NewGuid().ToString("N"))
    Private ReadOnly termDir As String = Path.Combine(root, "terminal")
    Private ReadOnly pcDir As String = Path.Combine(root, "pc")
    Private ReadOnly h As IntPtr

    Public Sub New()
        ' The terminal's drive A maps to folder "A" under termDir, so "A:\x" in a call corresponds
        ' to Term("A/x") in the checks.
        Directory.CreateDirectory(Path.Combine(termDir, "A"))
        Directory.CreateDirectory(pcDir)
        ' The variable is process-wide and must be set before Open so the handle sees this test's
        ' folder.
        Environment.SetEnvironmentVariable("FLINK_TERMINAL", termDir)
        h = Open(Def.FLK_MODE_HT)
    End Sub

    ''' <summary>
    ''' The handle is closed before the folders are deleted, and the tree is removed recursively.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Api.FLKClose(h, Def.FLK_CLOSE_NORMAL)
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Every handle opens COM1 at 8 data bits and 1 stop bit; the speed defaults to 9600 and the
    ''' parity to none.
    ''' </summary>
    Private Shared Function Open(ByVal mode As Short, Optional ByVal speed As Short = Def.FLK_B9600, Optional ByVal parity As Short = Def.FLK_PARI_NON) As IntPtr
        Dim rsprm As New FLK_RSPRM With {.speed = speed, .length = Def.FLK_CHAR8, .parity = parity, .stop_bit = Def.FLK_STOP1}
        Return Api.FLKOpen("COM1", Nothing, rsprm, mode, IntPtr.Zero, 0)
    End Function

    ''' <summary>
    ''' When text is Nothing, nothing is written and only the path is returned, so Pc and Term also
    ''' serve as path builders. Parent folders such as "sub" are created first.
    ''' </summary>
    Private Shared Function Write(ByVal path As String, ByVal text As String) As String
        If text IsNot Nothing Then
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            File.WriteAllText(path, text)
        End If
        Return path
    End Function

    Private Function Pc(ByVal name As String, Optional ByVal text As String = Nothing) As String
        Return Write(Path.Combine(pcDir, name), text)
    End Function

    Private Function Term(ByVal name As String, Optional ByVal text As String = Nothing) As String
        Return Write(Path.Combine(termDir, name), text)
    End Function

    <Fact>
    Public Sub OpensAndClosesInHtAndPcMode()
        Dim pcRun As IntPtr = Open(Def.FLK_MODE_PC)
        Assert.NotEqual(IntPtr.Zero, h)
        Assert.NotEqual(IntPtr.Zero, pcRun)
        Assert.Equal(Def.FLK_OK, Api.FLKClose(pcRun, Def.FLK_CLOSE_NORMAL))
        ' Once pcRun is closed, a call on its stale handle is expected to give FLK_PRM instead of
        ' succeeding.
        Assert.Equal(Def.FLK_PRM, Api.FLKBeep(pcRun))
    End Sub

    <Fact>
    Public Sub SendsFilesFromOneFolderOrRecursively()
        Pc("a.txt", "one")
        Pc("b.txt", "two")
        Pc("sub/c.txt", "three")
        ' With FLK_TRANS_NORMAL, "*.txt" matches only a.txt and b.txt at the top level.
        ' FLK_TRANS_RECURSIVE also sends sub/c.txt and keeps its sub folder on the terminal.
        Assert.Equal(Def.FLK_OK, Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("*.txt"), "A:\", Def.FLK_PROTECT_VALID))
        Assert.Equal({"one", "two"}, {File.ReadAllText(Term("A/a.txt")), File.ReadAllText(Term("A/b.txt"))})
        Assert.False(File.Exists(Term("A/sub/c.txt")))
        Assert.Equal(Def.FLK_OK, Api.FLKFileSend(h, Def.FLK_TRANS_RECURSIVE, Pc("*.txt"), "A:\", Def.FLK_PROTECT_VALID))
        Assert.Equal("three", File.ReadAllText(Term("A/sub/c.txt")))
    End Sub

    <Fact>
    Public Sub AppendsPcFileToTerminalFile()
        Term("A/log.txt", "head ")
        ' The PC file is appended, not copied over: "head " plus "tail" gives "head tail".
        Assert.Equal(Def.FLK_OK, Api.FLKFileAdd(h, Pc("tail.txt", "tail"), "A:\log.txt"))
        Assert.Equal("head tail", File.ReadAllText(Term("A/log.txt")))
    End Sub

    <Fact>
    Public Sub ReceivesTerminalFiles()
        Term("A/x.dat", "x")
        Term("A/y.dat", "y")
        Assert.Equal(Def.FLK_OK, Api.FLKFileRecv(h, Def.FLK_TRANS_NORMAL, "A:\*.dat", pcDir, Def.FLK_PROTECT_VALID))
        Assert.Equal({"x", "y"}, {File.ReadAllText(Pc("x.dat")), File.ReadAllText(Pc("y.dat"))})
    End Sub

    <Fact>
    Public Sub ReadsStatusOfLastTransferWithWholeName()
        Pc("a.txt", "12")
        Dim last As String = Pc("b.txt", "345")
        Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("*.txt"), "A:\", Def.FLK_PROTECT_VALID)
        Dim status As New FLK_STATUS
        Assert.Equal(Def.FLK_OK, Api.FLKReadStatus(h, status))
        Assert.Equal({Def.FLK_STATUS_END, Def.FLK_SND_EXEC}, {status.status, status.function})
        Assert.Equal(last, New String(status.FileName))
        ' Worked numbers: total_size 5 is "12" (2 bytes) plus "345" (3 bytes) and total_count is
        ' 2. file_size 3 and file_count 2 describe the last file, b.txt, whose full PC path is in
        ' FileName.
        Assert.Equal({5, 2, 3, 2}, {status.total_size, status.total_count, status.file_size, status.file_count})
    End Sub

    <Fact>
    Public Sub ReadsErrorOfFailedSend()
        ' Sending a file that does not exist returns FLK_NG and leaves an error record that
        ' FLKReadErrStat can still fetch afterwards.
        Assert.Equal(Def.FLK_NG, Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("none.txt"), "A:\", Def.FLK_PROTECT_VALID))
        Dim err As New FLK_ERRINFO
        Assert.Equal(Def.FLK_OK, Api.FLKReadErrStat(h, err))
        Assert.Equal(New Byte() {1, Def.FLK_CMD_FSEND_TINFO, 1, 2}, {err.kind, err.command, err.category, err.detail})
        Assert.Equal(2, err.biosStat)
    End Sub

    <Fact>
    Public Sub DeletesAndMovesTerminalFiles()
        Term("A/old.txt", "o")
        Term("A/keep.txt", "k")
        Assert.Equal(Def.FLK_OK, Api.FLKFileDelete(h, "A:\old.txt"))
        Assert.Equal(Def.FLK_OK, Api.FLKFileMove(h, "A:\keep.txt", "A:\new.txt"))
        Assert.Equal({Term("A/new.txt")}, Directory.GetFiles(Term("A")))
    End Sub

    <Fact>
    Public Sub MakesFolderWithDateAndAttributes()
        Dim made As New FLK_DATETIME With {.day = 6, .month = 5, .year = 2024, .hour = 7, .min = 8, .sec = 9}
        ' The FLK_DATETIME becomes the folder's last write time. When the attributes are read
        ' back, FLK_A_SUBDIR is added to the requested FLK_A_RDONLY.
        Assert.Equal(Def.FLK_OK, Api.FLKMakeDir(h, "A:\LOGS", made, Def.FLK_A_RDONLY))
        Assert.Equal(New DateTime(2024, 5, 6, 7, 8, 9), Directory.GetLastWriteTime(Term("A/LOGS")))
        Dim info As New FLK_FINFOEX
        Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\LOGS", info)
        Assert.Equal(Def.FLK_A_SUBDIR Or Def.FLK_A_RDONLY, info.atr)
    End Sub

    <Fact>
    Public Sub ListsFilesWithWholeNamesAndChangesTheirInfo()
        File.SetLastWriteTime(Term("A/a.txt", "1"), New DateTime(2023, 1, 2, 3, 4, 5))
        Term("A/b.txt", "22")
        Dim info As New FLK_FINFOEX
        Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\*.txt", info))
        Assert.Equal("A:\a.txt", New String(info.name))
        ' Entries come back in name order, a before b. For a.txt, day 2 and month 1 come from the
        ' write time set above, size is 1 byte, and atr is 0 for a plain file.
        Assert.Equal({2, 1, 2023, 3, 4, 5, 1, 0}, {CInt(info.day), info.month, info.year, info.hour, info.min, info.sec, info.size, info.atr})
        Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_NEXT, "A:\*.txt", info))
        Assert.Equal("A:\b.txt", New String(info.name))
        Assert.Equal(2, info.size)

        info.year = 2022
        info.atr = Def.FLK_A_RDONLY
        ' FLKSetFileInfoEx finds the file by the name held in info, here A:\b.txt, and applies
        ' only the edited year and attribute.
        Assert.Equal(Def.FLK_OK, Api.FLKSetFileInfoEx(h, info))
        Assert.Equal(2022, File.GetLastWriteTime(Term("A/b.txt")).Year)
        ' b.txt was the last match, so the next FLK_GET_NEXT ends the listing with FLK_NG.
        Assert.Equal(Def.FLK_NG, Api.FLKGetFileInfoEx(h, Def.FLK_GET_NEXT, "A:\*.txt", info))
        Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\b.txt", info)
        Assert.Equal(Def.FLK_A_RDONLY, info.atr)
    End Sub

    <Fact>
    Public Sub NonAsciiNameRoundTripsThroughFileInfo()
        Term("A/データ.txt", "d")
        Dim info As New FLK_FINFOEX
        Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\*.txt", info))
        ' The Japanese name must survive the char array in both directions so that
        ' FLKSetFileInfoEx can find the same file.
        Assert.Equal("A:\データ.txt", New String(info.name))
        info.year = 2021
        Assert.Equal(Def.FLK_OK, Api.FLKSetFileInfoEx(h, info))
        Assert.Equal(2021, File.GetLastWriteTime(Term("A/データ.txt")).Year)
    End Sub

    <Fact>
    Public Sub SetsAndReadsClockAndRefusesOtherModes()
        Dim setTo As New FLK_DATETIME With {.day = 31, .month = 12, .year = 2030, .hour = 23, .min = 59, .sec = 0}
        Assert.Equal(Def.FLK_OK, Api.FLKDateTime(h, Def.FLK_SET_MODE, setTo))
        Dim now As New FLK_DATETIME
        Assert.Equal(Def.FLK_OK, Api.FLKDateTime(h, Def.FLK_GET_MODE, now))
        Assert.Equal({31, 12, 2030, 23, 59}, {CInt(now.day), now.month, now.year, now.hour, now.min})
        ' The clock keeps running after the set, so the seconds may have moved up to 2 by the time
        ' it is read.
        Assert.InRange(now.sec, 0, 2)
        ' Mode 3 is neither FLK_SET_MODE nor FLK_GET_MODE, so the call returns FLK_PRM and leaves
        ' the structure as it was, with year still 2030.
        Assert.Equal(Def.FLK_PRM, Api.FLKDateTime(h, 3, now))
        Assert.Equal(2030, now.year)
    End Sub

    <Fact>
    Public Sub ReadsDiskSizeFreeRoomAndState()
        Term("A/big.bin", New String("x"c, 1000))
        Dim disk As New FLK_DINFO
        Assert.Equal(Def.FLK_OK, Api.FLKGetDiskInfo(h, AscW("A"c), disk))
        ' 16 << 20 is 16,777,216 bytes of capacity; the free room is that minus the 1000 bytes of
        ' big.bin.
        Assert.Equal({16 << 20, (16 << 20) - 1000, Def.FLK_DINFO_NORMAL}, {disk.size, disk.freex, disk.status})
        ' No B folder exists under termDir, so drive B reports FLK_DINFO_NODISK.
        Api.FLKGetDiskInfo(h, AscW("B"c), disk)
        Assert.Equal(Def.FLK_DINFO_NODISK, disk.status)
    End Sub

    <Fact>
    Public Sub ReadsSystemInformation()
        Dim sys As New FLK_SYSINFO
        Assert.Equal(Def.FLK_OK, Api.FLKGetSysInfo(h, sys))
        ' CInt on the first element makes the whole array Integer, so it compares with the Integer
        ' literals.
        Assert.Equal({&H102, 3, 4, 5, 6, 7}, {CInt(sys.id), sys.ftpver, sys.code(0), sys.code(1), sys.code(2), sys.model})
    End Sub

    <Fact>
    Public Sub ShowsMessageAndBeeps()
        Assert.Equal(Def.FLK_OK, Api.FLKMsgSend(h, "HELLO"))
        Assert.Equal(Def.FLK_OK, Api.FLKBeep(h))
        ' Each display call adds one line to display.log in call order.
        Assert.Equal({"HELLO", "BEEP"}, File.ReadAllLines(Term("display.log")))
    End Sub

    <Fact>
    Public Sub ServesTerminalRequestsInPcRunMode()
        Dim run As IntPtr = Open(Def.FLK_MODE_PC)
        Term("A/up.txt", "up")
        ' The script has one request per LF-ended line: RECV copies a PC file to A:\, SEND copies
        ' a terminal file to pcDir, and END stops.
        Dim script As String = Pc("run.txt", "RECV " & Pc("down.txt", "down") & " A:\" & vbLf & "SEND A:\up.txt " & pcDir & vbLf & "END" & vbLf)
        Assert.Equal(Def.FLK_OK, Api.FLKIdle(run, script))
        Dim kinds As New List(Of Short)
        Dim kind As Short
        ' FLKCmdRecv is called until it reports something other than FLK_RECV_IDLE. Here it gives
        ' one IDLE for each of the two transfer lines, then FLK_RECV_END.
        Do
            Assert.Equal(Def.FLK_OK, Api.FLKCmdRecv(run, kind, IntPtr.Zero))
            kinds.Add(kind)
        Loop While kind = Def.FLK_RECV_IDLE
        Assert.Equal({Def.FLK_RECV_IDLE, Def.FLK_RECV_IDLE, Def.FLK_RECV_END}, kinds)
        Assert.Equal("down", File.ReadAllText(Term("A/down.txt")))
        Assert.Equal("up", File.ReadAllText(Pc("up.txt")))

        File.Delete(Pc("up.txt"))
        Term("requests.txt", "SEND A:\up.txt " & pcDir & vbLf)
        ' With IntPtr.Zero instead of a script, requests are taken from requests.txt in the
        ' terminal folder. A single request without END still finishes with FLK_RECV_END on the
        ' first receive.
        Assert.Equal(Def.FLK_OK, Api.FLKIdle(run, IntPtr.Zero))
        Assert.Equal(Def.FLK_OK, Api.FLKCmdRecv(run, kind, IntPtr.Zero))
        Assert.Equal(Def.FLK_RECV_END, kind)
        Assert.True(File.Exists(Pc("up.txt")))
        ' This extra handle is closed here, while h is closed in Dispose.
        Api.FLKClose(run, Def.FLK_CLOSE_NORMAL)
    End Sub
End Class
