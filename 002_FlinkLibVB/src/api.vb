' Exposes the functions of a native library as shared methods: opening and closing a link, sending
' and receiving files, deleting, moving and describing remote files, and reading or setting device
' information. Each public method forwards its arguments to a matching Declare in the private
' dllApi class. Where the native side takes a structure, the wrapper allocates a byte array sized
' from the object's length field. The private inCall class then packs the object's fields into
' that array before the call, or unpacks the filled array into the object after it. Every buffer
' is local to one call, so the wrappers keep no state between calls, and native return codes come
' back unchanged except in FLKDateTime.
Imports System.Runtime.InteropServices
Public Class Api

#Region "通信機能"

    ''' <summary>
    ''' Packs the serial parameters into a byte buffer and passes it with the other arguments to the
    ''' native open call. The native result comes back as an IntPtr without any check.
    ''' </summary>
    Public Shared Function FLKOpen(ByVal device As String, ByVal cString() As Char, ByVal rsprm As FLK_RSPRM, ByVal mode As Short, ByVal hwnd As IntPtr, ByVal message As UInt32) As IntPtr
        ' rsprm.lengths sets the buffer size. It must cover the four fields that
        ' FLK_RSPRMToByteBuf copies, or Array.Copy throws.
        Dim byteRsprm(rsprm.lengths - 1) As Byte

        ' Packing has to happen before the native call, because the buffer starts out all zeros
        ' and the native side only ever sees these bytes.
        inCall.FLK_RSPRMToByteBuf(rsprm, byteRsprm)
        Dim retVal As IntPtr = dllApi.FLKOpen(device, cString, byteRsprm, mode, hwnd, message)
        Return (retVal)
    End Function

    Public Shared Function FLKFileSend(ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal dir As String, ByVal protect As Short) As Integer
        Dim retVal As Integer = dllApi.FLKFileSend(hPort, mode, fName, dir, protect)
        Return (retVal)
    End Function

    Public Shared Function FLKFileAdd(ByVal hPort As IntPtr, ByVal sfName As String, ByVal rfName As String) As Integer
        Dim retVal As Integer = dllApi.FLKFileAdd(hPort, sfName, rfName)
        Return (retVal)
    End Function

    Public Shared Function FLKFileRecv(ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal dir As String, ByVal protect As Short) As Integer
        Dim retVal As Integer = dllApi.FLKFileRecv(hPort, mode, fName, dir, protect)
        Return (retVal)
    End Function

    Public Shared Function FLKClose(ByVal hPort As IntPtr, ByVal endKind As Integer) As Integer
        Dim retVal As Integer = dllApi.FLKClose(hPort, endKind)
        Return (retVal)
    End Function

    ''' <summary>
    ''' Native-fill pattern: a zeroed buffer of errinfo.length bytes goes to the native call, which
    ''' writes into it. The bytes are then decoded into errinfo whatever the return code is.
    ''' </summary>
    Public Shared Function FLKReadErrStat(ByVal hPort As IntPtr, ByVal errinfo As FLK_ERRINFO) As Integer
        Dim byteErrinfo(errinfo.length - 1) As Byte
        Dim retVal As Integer = dllApi.FLKReadErrStat(hPort, byteErrinfo)
        ' Decoding reads bytes 0 to 7, so errinfo.length must be at least 8 or
        ' BitConverter.ToInt32 throws.
        inCall.ByteBufToFLK_ERRINFO(byteErrinfo, errinfo)
        Return (retVal)
    End Function

    ''' <summary>
    ''' Same native-fill pattern as FLKReadErrStat. The decoder reads up to byte 531, so
    ''' flkstatus.length must be at least 532.
    ''' </summary>
    Public Shared Function FLKReadStatus(ByVal hPort As IntPtr, ByVal flkstatus As FLK_STATUS) As Integer
        Dim byteFlkstatus(flkstatus.length - 1) As Byte
        Dim retVal As Integer = dllApi.FLKReadStatus(hPort, byteFlkstatus)
        inCall.ByteBufToFLK_STATUS(byteFlkstatus, flkstatus)
        Return (retVal)
    End Function

    Public Shared Function FLKIdle(ByVal hPort As IntPtr, ByVal script As String) As Integer
        Dim retVal As Integer = dllApi.FLKIdle(hPort, script)
        Return (retVal)
    End Function

    ''' <summary>
    ''' The NULLPtr argument is ignored and IntPtr.Zero is always passed. This lets callers send a
    ''' null script pointer instead of a string.
    ''' </summary>
    Public Shared Function FLKIdle(ByVal hPort As IntPtr, ByVal NULLPtr As IntPtr) As Integer
        Dim retVal As Integer = dllApi.FLKIdle(hPort, IntPtr.Zero)
        Return (retVal)
    End Function

    ''' <summary>
    ''' endKind is ByRef here and in the native declaration, so whatever value the native call
    ''' writes back reaches the caller's variable.
    ''' </summary>
    Public Shared Function FLKCmdRecv(ByVal hPort As IntPtr, ByRef endKind As Short, ByVal script As String) As Integer
        Dim retVal As Integer = dllApi.FLKCmdRecv(hPort, endKind, script)
        Return (retVal)
    End Function

    ''' <summary>
    ''' As with the FLKIdle overload, the pointer argument is discarded and a null pointer goes to
    ''' the native side.
    ''' </summary>
    Public Shared Function FLKCmdRecv(ByVal hPort As IntPtr, ByRef endKind As Short, ByVal NULLPtr As IntPtr) As Integer
        Dim retVal As Integer = dllApi.FLKCmdRecv(hPort, endKind, IntPtr.Zero)
        Return (retVal)
    End Function
#End Region

#Region "ファイル機能"
    Public Shared Function FLKFileDelete(ByVal hPort As IntPtr, ByVal fName As String) As Integer
        Dim retVal As Integer = dllApi.FLKFileDelete(hPort, fName)
        Return (retVal)
    End Function

    Public Shared Function FLKFileMove(ByVal hPort As IntPtr, ByVal sfName As String, ByVal dfName As String) As Integer
        Dim retVal As Integer = dllApi.FLKFileMove(hPort, sfName, dfName)
        Return (retVal)
    End Function

    ''' <summary>
    ''' The directory's date and time are packed into a buffer of datetime.length bytes before the
    ''' native call. atr is passed through as a single byte.
    ''' </summary>
    Public Shared Function FLKMakeDir(ByVal hPort As IntPtr, ByVal mDir As String, ByVal datetime As FLK_DATETIME, ByVal atr As Byte) As Integer
        Dim byteDatetime(datetime.length - 1) As Byte
        inCall.FLK_DATETIMEToByteBuf(datetime, byteDatetime)
        Dim retVal As Integer = dllApi.FLKMakeDir(hPort, mDir, byteDatetime, atr)
        Return (retVal)
    End Function

    ''' <summary>
    ''' The buffer is filled natively and then decoded. The decoder reads up to byte 523, so
    ''' finfoex.length must be at least 524.
    ''' </summary>
    Public Shared Function FLKGetFileInfoEx(ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal finfoex As FLK_FINFOEX) As Integer
        Dim byteFinfoex(finfoex.length - 1) As Byte
        Dim retVal As Integer = dllApi.FLKGetFileInfoEx(hPort, mode, fName, byteFinfoex)
        inCall.ByteBufToFLK_FINFOEX(byteFinfoex, finfoex)
        Return (retVal)
    End Function

    ''' <summary>
    ''' The reverse of FLKGetFileInfoEx: finfoex is packed into the buffer first, starting with its
    ''' name as 256 UTF-16 units, and then the buffer is sent.
    ''' </summary>
    Public Shared Function FLKSetFileInfoEx(ByVal hPort As IntPtr, ByVal finfoex As FLK_FINFOEX) As Integer
        Dim byteFinfoex(finfoex.length - 1) As Byte
        inCall.FLK_FINFOEXToByteBuf(finfoex, byteFinfoex)
        Dim retVal As Integer = dllApi.FLKSetFileInfoEx(hPort, byteFinfoex)
        Return (retVal)
    End Function

#End Region

#Region "環境設定"

    ''' <summary>
    ''' FLK_SET_MODE encodes datetime and passes it to the native call. FLK_GET_MODE lets the native
    ''' call fill the buffer and then decodes it into datetime.
    ''' </summary>
    Public Shared Function FLKDateTime(ByVal hPort As IntPtr, ByVal mode As Short, ByVal datetime As FLK_DATETIME) As Integer
        Dim retVal As Integer
        ' The buffer is allocated before the mode is checked. In get mode the native call
        ' therefore receives a zero-filled buffer of datetime.length bytes.
        Dim byteDatetime(datetime.length - 1) As Byte
        Select Case mode
            Case Def.FLK_SET_MODE
                inCall.FLK_DATETIMEToByteBuf(datetime, byteDatetime)
                retVal = dllApi.FLKDateTime(hPort, mode, byteDatetime)
            Case Def.FLK_GET_MODE
                retVal = dllApi.FLKDateTime(hPort, mode, byteDatetime)
                inCall.ByteBufToFLK_DATETIME(byteDatetime, datetime)
            ' Any other mode returns FLK_PRM without calling the native library, and datetime is left
            ' untouched.
            Case Else
                retVal = Def.FLK_PRM
        End Select
        Return (retVal)
    End Function


    ''' <summary>
    ''' drive is passed through as a byte. The decoder reads bytes 0 to 8, so dinfo.length must be
    ''' at least 9.
    ''' </summary>
    Public Shared Function FLKGetDiskInfo(ByVal hPort As IntPtr, ByVal drive As Byte, ByVal dinfo As FLK_DINFO) As Integer
        Dim byteDinfo(dinfo.length - 1) As Byte
        Dim retVal As Integer = dllApi.FLKGetDiskInfo(hPort, drive, byteDinfo)
        inCall.ByteBufToFLK_DINFO(byteDinfo, dinfo)
        Return (retVal)
    End Function

    ''' <summary>
    ''' The decoder's layout depends on sysinfo.code.Length, so sysinfo.length must cover 3 +
    ''' code.Length + 1 bytes.
    ''' </summary>
    Public Shared Function FLKGetSysInfo(ByVal hPort As IntPtr, ByVal sysinfo As FLK_SYSINFO) As Integer
        Dim byteSysinfo(sysinfo.length - 1) As Byte
        Dim retVal As Integer = dllApi.FLKGetSysInfo(hPort, byteSysinfo)
        inCall.ByteBufToFLK_SYSINFO(byteSysinfo, sysinfo)
        Return (retVal)
    End Function


    Public Shared Function FLKMsgSend(ByVal hPort As IntPtr, ByVal msg As String) As Integer
        Dim retVal As Integer = dllApi.FLKMsgSend(hPort, msg)
        Return (retVal)
    End Function


    Public Shared Function FLKBeep(ByVal hPort As IntPtr) As Integer
        Dim retVal As Integer = dllApi.FLKBeep(hPort)
        Return (retVal)
    End Function


#End Region

    ''' <summary>
    ''' Holds the conversions between managed objects and the flat byte layouts used by the native
    ''' calls. Each routine walks a running offset through the buffer in field order, so reordering
    ''' lines changes the layout.
    ''' </summary>
    Private Class inCall

#Region "インラインプロシージャ"

        ''' <summary>
        ''' Each field is written with BitConverter in the machine's byte order, taking as many
        ''' bytes as Marshal.SizeOf reports for that field's type. The order is speed, length,
        ''' parity, stop_bit.
        ''' </summary>
        Public Shared Sub FLK_RSPRMToByteBuf(ByVal Rsprm As FLK_RSPRM, ByVal ByteBuf() As Byte)
            Dim offset As Integer
            System.Array.Copy(BitConverter.GetBytes(Rsprm.speed), 0, ByteBuf, offset, Marshal.SizeOf(Rsprm.speed))
            offset += Marshal.SizeOf(Rsprm.speed)
            System.Array.Copy(BitConverter.GetBytes(Rsprm.length), 0, ByteBuf, offset, Marshal.SizeOf(Rsprm.length))
            offset += Marshal.SizeOf(Rsprm.length)
            System.Array.Copy(BitConverter.GetBytes(Rsprm.parity), 0, ByteBuf, offset, Marshal.SizeOf(Rsprm.parity))
            offset += Marshal.SizeOf(Rsprm.parity)
            System.Array.Copy(BitConverter.GetBytes(Rsprm.stop_bit), 0, ByteBuf, offset, Marshal.SizeOf(Rsprm.stop_bit))
            offset += Marshal.SizeOf(Rsprm.stop_bit)
        End Sub

        ''' <summary>
        ''' Layout: kind, command, category and detail as one byte each at offsets 0 to 3, then
        ''' biosStat as an Int32 at offset 4.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_ERRINFO(ByVal ByteBuf() As Byte, ByVal errinfo As FLK_ERRINFO)
            Dim offset As Integer
            errinfo.kind = ByteBuf(offset)
            offset += 1
            errinfo.command = ByteBuf(offset)
            offset += 1
            errinfo.category = ByteBuf(offset)
            offset += 1
            errinfo.detail = ByteBuf(offset)
            offset += 1
            errinfo.biosStat = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
        End Sub
        ''' <summary>
        ''' Layout read here: status (2 bytes), function (2), a 256-character UTF-16 name field
        ''' (512 bytes), then four Int32 counters. The counters start at byte 516, so the buffer
        ''' must be at least 532 bytes.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_STATUS(ByVal ByteBuf() As Byte, ByVal flkstatus As FLK_STATUS)
            Dim i As Integer
            Dim wChar As Integer
            Dim offset As Integer
            flkstatus.status = BitConverter.ToInt16(ByteBuf, offset)
            offset += 2
            flkstatus.function = BitConverter.ToInt16(ByteBuf, offset)
            offset += 2
            flkstatus.FileName = ""
            For i = 0 To 255
                ' Each character is a little-endian UTF-16 code unit, so the second byte is the
                ' high byte. For example, bytes 41 00 produce wChar &H41.
                wChar = ByteBuf(offset + 1) * &H100 + ByteBuf(offset)
                If (wChar <> &H0) Then
                    flkstatus.FileName &= ChrW(wChar)
                    offset += 2
                Else
                    ' The first zero unit ends the name and skips the rest of the 512-byte field.
                    ' For the name "AB", the zero is found at i=2 with offset 8, and 8 + (256-2)*2
                    ' = 516. A name filling all 256 units also ends at 4 + 512 = 516.
                    offset += (256 - i) * 2
                    Exit For
                End If
            Next
            flkstatus.total_size = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            flkstatus.total_count = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            flkstatus.file_size = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            flkstatus.file_count = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
        End Sub
        ''' <summary>
        ''' Each value is narrowed with CShort before GetBytes, but the number of bytes copied comes
        ''' from Marshal.SizeOf of the field itself. The field types therefore decide the packed
        ''' width. The order is day, month, year, sec, min, hour.
        ''' </summary>
        Public Shared Sub FLK_DATETIMEToByteBuf(ByVal datetime As FLK_DATETIME, ByVal ByteBuf() As Byte)
            Dim offset As Integer
            System.Array.Copy(BitConverter.GetBytes(CShort(datetime.day)), 0, ByteBuf, offset, Marshal.SizeOf(datetime.day))
            offset += Marshal.SizeOf(datetime.day)
            System.Array.Copy(BitConverter.GetBytes(CShort(datetime.month)), 0, ByteBuf, offset, Marshal.SizeOf(datetime.month))
            offset += Marshal.SizeOf(datetime.month)
            System.Array.Copy(BitConverter.GetBytes(datetime.year), 0, ByteBuf, offset, Marshal.SizeOf(datetime.year))
            offset += Marshal.SizeOf(datetime.year)
            System.Array.Copy(BitConverter.GetBytes(CShort(datetime.sec)), 0, ByteBuf, offset, Marshal.SizeOf(datetime.sec))
            offset += Marshal.SizeOf(datetime.sec)
            System.Array.Copy(BitConverter.GetBytes(CShort(datetime.min)), 0, ByteBuf, offset, Marshal.SizeOf(datetime.min))
            offset += Marshal.SizeOf(datetime.min)
            System.Array.Copy(BitConverter.GetBytes(CShort(datetime.hour)), 0, ByteBuf, offset, Marshal.SizeOf(datetime.hour))
            offset += Marshal.SizeOf(datetime.hour)
        End Sub

        ''' <summary>
        ''' Reads a fixed 7-byte layout: day at 0, month at 1, year as Int16 at 2 to 3, then sec,
        ''' min and hour at 4, 5 and 6.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_DATETIME(ByVal ByteBuf() As Byte, ByVal datetime As FLK_DATETIME)
            Dim offset As Integer
            datetime.day = ByteBuf(offset)
            offset += 1
            datetime.month = ByteBuf(offset)
            offset += 1
            datetime.year = BitConverter.ToInt16(ByteBuf, offset)
            offset += 2
            datetime.sec = ByteBuf(offset)
            offset += 1
            datetime.min = ByteBuf(offset)
            offset += 1
            datetime.hour = ByteBuf(offset)
            offset += 1
        End Sub

        Public Shared Sub FLK_FINFOEXToByteBuf(ByVal finfoex As FLK_FINFOEX, ByVal ByteBuf() As Byte)
            Dim wChar As Integer
            Dim offset As Integer
            ' Always writes exactly 256 units, 512 bytes. Shorter names are padded with zeros, and
            ' names of 256 units or more are cut at 256 with no terminating zero.
            For i As Integer = 0 To 255
                If (i < finfoex.name.Length) Then
                    wChar = AscW(finfoex.name(i))
                Else
                    wChar = 0
                End If

                ' Splits the UTF-16 code unit into its low byte and then its high byte. For
                ' example, 'A' (&H41) gives 41 then 00.
                ByteBuf(offset) = wChar Mod &H100S
                ByteBuf(offset + 1) = wChar \ &H100S
                offset += 2
            Next

            ' The fields after the name start at byte 512 and are written in the order day, month,
            ' year, sec, min, hour, size, atr. Each field's width comes from Marshal.SizeOf of its
            ' type.
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.day)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.day))
            offset += Marshal.SizeOf(finfoex.day)
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.month)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.month))
            offset += Marshal.SizeOf(finfoex.month)
            System.Array.Copy(BitConverter.GetBytes(finfoex.year), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.year))
            offset += Marshal.SizeOf(finfoex.year)
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.sec)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.sec))
            offset += Marshal.SizeOf(finfoex.sec)
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.min)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.min))
            offset += Marshal.SizeOf(finfoex.min)
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.hour)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.hour))
            offset += Marshal.SizeOf(finfoex.hour)
            System.Array.Copy(BitConverter.GetBytes(finfoex.size), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.size))
            offset += Marshal.SizeOf(finfoex.size)
            System.Array.Copy(BitConverter.GetBytes(CShort(finfoex.atr)), 0, ByteBuf, offset, Marshal.SizeOf(finfoex.atr))
            offset += Marshal.SizeOf(finfoex.atr)

        End Sub


        ''' <summary>
        ''' The name is decoded the same way as in ByteBufToFLK_STATUS. Reading stops at the first
        ''' zero unit or after 256 units, and in both cases offset ends at 512.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_FINFOEX(ByVal ByteBuf() As Byte, ByVal finfoex As FLK_FINFOEX)
            Dim i As Integer
            Dim offset As Integer
            Dim wChar As Integer

            finfoex.name = ""
            For i = 0 To 255
                wChar = ByteBuf(offset + 1) * &H100 + ByteBuf(offset)
                If (wChar <> &H0) Then
                    finfoex.name &= ChrW(wChar)
                    offset += 2
                Else

                    ' Jumps over the zero and any padding after it, so the fixed fields that
                    ' follow are always read from byte 512 on.
                    offset += (256 - i) * 2
                    Exit For
                End If

            Next

            ' Fixed layout after the name: day at 512, month at 513, year as Int16 at 514, then
            ' sec, min and hour at 516 to 518.
            finfoex.day = ByteBuf(offset)
            offset += 1
            finfoex.month = ByteBuf(offset)
            offset += 1

            finfoex.year = BitConverter.ToInt16(ByteBuf, offset)
            offset += 2

            finfoex.sec = ByteBuf(offset)
            offset += 1
            finfoex.min = ByteBuf(offset)
            offset += 1
            finfoex.hour = ByteBuf(offset)
            offset += 1

            ' size is an Int32 at bytes 519 to 522 and atr is the single byte at 523.
            finfoex.size = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            finfoex.atr = ByteBuf(offset)
            offset += 1
        End Sub

        ''' <summary>
        ''' Layout: size as an Int32 at 0, freex as an Int32 at 4, and status as one byte at 8.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_DINFO(ByVal ByteBuf() As Byte, ByVal dinfo As FLK_DINFO)
            Dim offset As Integer
            dinfo.size = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            dinfo.freex = BitConverter.ToInt32(ByteBuf, offset)
            offset += 4
            dinfo.status = ByteBuf(offset)
            offset += 1
        End Sub

        ''' <summary>
        ''' Layout: id as an Int16 at 0 and ftpver at 2. Then come as many code bytes as the array
        ''' already holds, followed by model.
        ''' </summary>
        Public Shared Sub ByteBufToFLK_SYSINFO(ByVal ByteBuf() As Byte, ByVal sysinfo As FLK_SYSINFO)
            Dim i As Integer
            Dim offset As Integer
            sysinfo.id = BitConverter.ToInt16(ByteBuf, offset)
            offset += 2
            sysinfo.ftpver = ByteBuf(offset)
            offset += 1
            ' sysinfo.code must already be allocated, because its length sets how many bytes are
            ' copied and where model is read. For example, with 4 elements code takes bytes 3 to 6
            ' and model is byte 7.
            For i = 0 To sysinfo.code.Length - 1
                sysinfo.code(i) = ByteBuf(offset)
                offset += 1
            Next
            sysinfo.model = ByteBuf(offset)
            offset += 1
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Declare Ansi makes String arguments pass to the native side as ANSI strings. Byte arrays
    ''' pass as pointers to their data, so native writes into the buffers are visible to the
    ''' wrappers afterwards.
    ''' </summary>
    Private Class dllApi
#Region "DLL宣言部"
        '//DLL宣言部

#Region "通信機能"

        ''' <summary>
        ''' The serial parameters go as a raw byte array rather than a structure. Their layout is
        ''' whatever inCall.FLK_RSPRMToByteBuf writes.
        ''' </summary>
        Declare Ansi Function FLKOpen Lib "FlinkLib.dll" _
(ByVal device As String, ByVal cString() As Char, ByVal rsprm() As Byte, ByVal mode As Short, ByVal hwnd As IntPtr, ByVal message As UInt32) As IntPtr

        Declare Ansi Function FLKFileSend Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal dir As String, ByVal protect As Short) As Integer


        Declare Ansi Function FLKFileAdd Lib "FlinkLib.dll" _
          (ByVal hPort As IntPtr, ByVal sfName As String, ByVal rfName As String) As Integer

        Declare Ansi Function FLKFileRecv Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal dir As String, ByVal protect As Short) As Integer


        Declare Ansi Function FLKClose Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal endKind As Integer) As Integer

        Declare Ansi Function FLKReadErrStat Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal errinfo() As Byte) As Integer

        Declare Ansi Function FLKReadStatus Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal flkstatus() As Byte) As Integer


        Declare Ansi Function FLKIdle Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal script As String) As Integer

        ''' <summary>
        ''' This second entry binds the same native export with a pointer parameter, so a null can
        ''' be passed in place of a string.
        ''' </summary>
        Declare Ansi Function FLKIdle Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal NULLPtr As IntPtr) As Integer


        Declare Ansi Function FLKCmdRecv Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByRef endKind As Short, ByVal script As String) As Integer

        ''' <summary>
        ''' This is the pointer form of FLKCmdRecv, used by the wrapper that passes IntPtr.Zero.
        ''' endKind is still written back through ByRef.
        ''' </summary>
        Declare Ansi Function FLKCmdRecv Lib "FlinkLib.dll" _
           (ByVal hPort As IntPtr, ByRef endKind As Short, ByVal NULLPtr As IntPtr) As Integer

#End Region

#Region "ファイル機能"
        Declare Ansi Function FLKFileDelete Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal fName As String) As Integer

        Declare Ansi Function FLKFileMove Lib "FlinkLib.dll" _
        (ByVal hPort As IntPtr, ByVal sfName As String, ByVal dfName As String) As Integer


        Declare Ansi Function FLKMakeDir Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal mDir As String, ByVal datetime() As Byte, ByVal atr As Byte) As Integer


        Declare Ansi Function FLKGetFileInfoEx Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal mode As Short, ByVal fName As String, ByVal finfoex() As Byte) As Integer

        Declare Ansi Function FLKSetFileInfoEx Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal finfoex() As Byte) As Integer


#End Region

#Region "環境設定"

        ''' <summary>
        ''' The one buffer carries data in either direction. The mode argument decides whether the
        ''' native side reads it or fills it.
        ''' </summary>
        Declare Ansi Function FLKDateTime Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal mode As Short, ByVal datetime() As Byte) As Integer

        Declare Ansi Function FLKGetDiskInfo Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal drive As Byte, ByVal dinfo() As Byte) As Integer

        Declare Ansi Function FLKGetSysInfo Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr, ByVal sysinfo() As Byte) As Integer


        Declare Ansi Function FLKMsgSend Lib "FlinkLib.dll" _
      (ByVal hPort As IntPtr, ByVal msg As String) As Integer


        Declare Ansi Function FLKBeep Lib "FlinkLib.dll" _
         (ByVal hPort As IntPtr) As Integer

#End Region

#End Region
    End Class


End Class
