' Usage: FlinkLibVBExample.exe PORT FILE...
' Opens an HT link on PORT, sends the FILEs to A:\, lists A:\, prints the transfer's status and closes.
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim rsprm As New FLK_RSPRM With {.speed = Def.FLK_B9600, .length = Def.FLK_CHAR8, .parity = Def.FLK_PARI_NON, .stop_bit = Def.FLK_STOP1}
        ' FLKOpen returns IntPtr.Zero when it fails, which the next check turns into exit code 1;
        ' with no arguments, args(0) throws before any call is made.
        Dim hPort As IntPtr = Api.FLKOpen(args(0), Nothing, rsprm, Def.FLK_MODE_HT, IntPtr.Zero, 0)
        If hPort = IntPtr.Zero Then
            Console.WriteLine("FLKOpen failed")
            Return 1
        End If
        For i As Integer = 1 To args.Length - 1
            ' Path.GetFullPath resolves a relative FILE against the current directory. Each file
            ' is sent on its own, and its result code is printed without stopping the loop.
            Console.WriteLine("FLKFileSend {0}: {1}", args(i), Api.FLKFileSend(hPort, Def.FLK_TRANS_NORMAL, Path.GetFullPath(args(i)), "A:\", Def.FLK_PROTECT_VALID))
        Next
        Dim status As New FLK_STATUS
        ' The status is read right after the sends, so it describes the last transfer; its return
        ' code is ignored.
        Api.FLKReadStatus(hPort, status)

        Dim info As New FLK_FINFOEX
        Dim mode As Short = Def.FLK_GET_FIRST
        ' The listing starts with FLK_GET_FIRST and continues with FLK_GET_NEXT until a call
        ' returns anything but FLK_OK.
        While Api.FLKGetFileInfoEx(hPort, mode, "A:\*", info) = Def.FLK_OK
            Console.WriteLine("{0,-24} {1:D4}-{2:D2}-{3:D2} {4:D2}:{5:D2}:{6:D2} {7,10}", New String(info.name),
                info.year, info.month, info.day, info.hour, info.min, info.sec, info.size)
            mode = Def.FLK_GET_NEXT
        End While

        Console.WriteLine("status {0}, function {1}, last file {2} ({3} bytes, {4} of {5}), {6} bytes in all",
            status.status, status.function, New String(status.FileName),
            status.file_size, status.file_count, status.total_count, status.total_size)
        ' Main returns 0 once the port opened, even if some sends failed.
        Api.FLKClose(hPort, Def.FLK_CLOSE_NORMAL)
        Return 0
    End Function
End Module
