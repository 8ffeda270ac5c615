/*
 * Exercises the Calib API against a temporary tree made for each test. The constructor creates a
 * terminal folder holding an A drive folder and a pc folder, points FLINK_TERMINAL at the terminal
 * folder and opens an HT handle; Dispose closes the handle and deletes the tree. Terminal paths
 * such as A:\x.txt are expected to appear as files under terminal/A. Each test seeds files through
 * Term or Pc, calls the API and then checks the disk or the filled structs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;
using static Calib.MoFlinkLibNet;

namespace Calib.Tests
{
    // One class, so one collection: the stand-in reads FLINK_TERMINAL and keeps state per process.
    public class ApiTests : IDisposable
    {
        /// <summary>
        /// A new GUID per instance, and xUnit builds one instance per test, so no two tests share
        /// files.
        /// </summary>
        readonly string root = Path.Combine(Path.GetTempPath(), "flk" + Guid.NewGuid().ToString("N"));
        readonly string term, pc;
        readonly IntPtr h;

        public ApiTests()
        {
            term = Path.Combine(root, "terminal");
            pc = Path.Combine(root, "pc");
            Directory.CreateDirectory(Path.Combine(term, "A"));
            Directory.CreateDirectory(pc);
            // Set before the handle is opened, since the tests then expect A:\ to resolve to the A
            // folder under term.
            Environment.SetEnvironmentVariable("FLINK_TERMINAL", term);
            h = Open(Def.FLK_MODE_HT);
        }

        public void Dispose()
        {
            // The handle is closed before the tree is deleted.
            Api.FLKClose(h, Def.FLK_CLOSE_NORMAL);
            Directory.Delete(root, true);
        }

        /// <summary>
        /// Defaults match the example program's settings; tests override one field at a time.
        /// </summary>
        static FLK_RSPRM Serial(short speed = Def.FLK_B9600, short parity = Def.FLK_PARI_NON)
        {
            return new FLK_RSPRM { speed = speed, length = Def.FLK_CHAR8, parity = parity, stop_bit = Def.FLK_STOP1 };
        }

        static IntPtr Open(short mode, FLK_RSPRM rsprm = null)
        {
            return Api.FLKOpen("COM1", null, rsprm ?? Serial(), mode, IntPtr.Zero, 0);
        }

        /// <summary>
        /// Creates parent folders first, so nested names such as sub/c.txt can be written.
        /// </summary>
        static string Write(string path, string text)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// With no text it only builds a path, which lets it build patterns like Pc("*.txt") or
        /// targets. With text it also writes the file and returns its path.
        /// </summary>
        string Pc(string name, string text = null)
        {
            return text == null ? Path.Combine(pc, name) : Write(Path.Combine(pc, name), text);
        }

        string Term(string name, string text = null)
        {
            return text == null ? Path.Combine(term, name) : Write(Path.Combine(term, name), text);
        }

        /// <summary>
        /// The structs hold fixed-size char buffers padded with NULs, which are trimmed here.
        /// </summary>
        static string Text(char[] chars)
        {
            return new string(chars).TrimEnd('\0');
        }

        [Fact]
        public void OpensAndClosesInHtAndPcMode()
        {
            IntPtr pcRun = Open(Def.FLK_MODE_PC);
            Assert.NotEqual(IntPtr.Zero, h);
            Assert.NotEqual(IntPtr.Zero, pcRun);
            Assert.Equal(Def.FLK_OK, Api.FLKClose(pcRun, Def.FLK_CLOSE_NORMAL));
            // After FLKClose the same handle is expected to be refused with FLK_PRM.
            Assert.Equal(Def.FLK_PRM, Api.FLKBeep(pcRun));
        }

        [Fact]
        public void OpenRefusesBadSerialParameters()
        {
            // Open is expected to return IntPtr.Zero for speed 9 and for parity 0.
            Assert.Equal(IntPtr.Zero, Open(Def.FLK_MODE_HT, Serial(speed: 9)));
            Assert.Equal(IntPtr.Zero, Open(Def.FLK_MODE_HT, Serial(parity: 0)));
        }

        [Fact]
        public void SendsFilesFromOneFolderOrRecursively()
        {
            Pc("a.txt", "one");
            Pc("b.txt", "two");
            Pc("sub/c.txt", "three");
            Assert.Equal(Def.FLK_OK, Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("*.txt"), "A:\\", Def.FLK_PROTECT_VALID));
            // FLK_TRANS_NORMAL copies only matches in the folder itself, so a.txt and b.txt arrive
            // but sub/c.txt does not. FLK_TRANS_RECURSIVE then copies sub/c.txt and keeps its sub
            // folder.
            Assert.Equal(new[] { "one", "two" }, new[] { "A/a.txt", "A/b.txt" }.Select(f => File.ReadAllText(Term(f))));
            Assert.False(File.Exists(Term("A/sub/c.txt")));
            Assert.Equal(Def.FLK_OK, Api.FLKFileSend(h, Def.FLK_TRANS_RECURSIVE, Pc("*.txt"), "A:\\", Def.FLK_PROTECT_VALID));
            Assert.Equal("three", File.ReadAllText(Term("A/sub/c.txt")));
        }

        [Fact]
        public void ProtectInvalidKeepsExistingFile()
        {
            Term("A/a.txt", "old");
            // With FLK_PROTECT_INVALID an existing target is left untouched, the send returns
            // FLK_NG and the error category is 2.
            Assert.Equal(Def.FLK_NG, Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("a.txt", "new"), "A:\\", Def.FLK_PROTECT_INVALID));
            Assert.Equal("old", File.ReadAllText(Term("A/a.txt")));
            var err = new FLK_ERRINFO();
            Api.FLKReadErrStat(h, err);
            Assert.Equal(2, err.category);
        }

        [Fact]
        public void AppendsPcFileToTerminalFile()
        {
            Term("A/log.txt", "head ");
            Assert.Equal(Def.FLK_OK, Api.FLKFileAdd(h, Pc("tail.txt", "tail"), "A:\\log.txt"));
            Assert.Equal("head tail", File.ReadAllText(Term("A/log.txt")));
        }

        [Fact]
        public void ReceivesTerminalFiles()
        {
            Term("A/x.dat", "x");
            Term("A/y.dat", "y");
            Assert.Equal(Def.FLK_OK, Api.FLKFileRecv(h, Def.FLK_TRANS_NORMAL, "A:\\*.dat", pc, Def.FLK_PROTECT_VALID));
            Assert.Equal(new[] { "x", "y" }, new[] { "x.dat", "y.dat" }.Select(f => File.ReadAllText(Pc(f))));
        }

        [Fact]
        public void ReadsStatusOfLastTransfer()
        {
            Pc("a.txt", "12");
            string last = Pc("b.txt", "345");
            Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("*.txt"), "A:\\", Def.FLK_PROTECT_VALID);
            var status = new FLK_STATUS();
            Assert.Equal(Def.FLK_OK, Api.FLKReadStatus(h, status));
            Assert.Equal(new[] { Def.FLK_STATUS_END, Def.FLK_SND_EXEC }, new[] { status.status, status.function });
            Assert.Equal(last, Text(status.FileName));
            // a.txt has 2 bytes and b.txt 3, so total_size is 5 and total_count is 2. file_size 3
            // and file_count 2 describe b.txt, the second and last file sent.
            Assert.Equal(new[] { 5, 2, 3, 2 }, new[] { status.total_size, status.total_count, status.file_size, status.file_count });
        }

        [Fact]
        public void ReadsErrorOfFailedSend()
        {
            Assert.Equal(Def.FLK_NG, Api.FLKFileSend(h, Def.FLK_TRANS_NORMAL, Pc("none.txt"), "A:\\", Def.FLK_PROTECT_VALID));
            var err = new FLK_ERRINFO();
            Assert.Equal(Def.FLK_OK, Api.FLKReadErrStat(h, err));
            // A missing source file is expected to give kind 1, command FLK_CMD_FSEND_TINFO,
            // category 1, detail 2 and biosStat 2.
            Assert.Equal(new byte[] { 1, Def.FLK_CMD_FSEND_TINFO, 1, 2 }, new[] { err.kind, err.command, err.category, err.detail });
            Assert.Equal(2, err.biosStat);
        }

        [Fact]
        public void DeletesAndMovesTerminalFiles()
        {
            Term("A/old.txt", "o");
            Term("A/keep.txt", "k");
            Assert.Equal(Def.FLK_OK, Api.FLKFileDelete(h, "A:\\old.txt"));
            Assert.Equal(Def.FLK_OK, Api.FLKFileMove(h, "A:\\keep.txt", "A:\\new.txt"));
            Assert.Equal(new[] { "new.txt" }, Directory.GetFiles(Term("A")).Select(Path.GetFileName));
        }

        [Fact]
        public void MakesFolderWithDateAndAttributes()
        {
            var when = new FLK_DATETIME { day = 6, month = 5, year = 2024, hour = 7, min = 8, sec = 9 };
            Assert.Equal(Def.FLK_OK, Api.FLKMakeDir(h, "A:\\LOGS", when, Def.FLK_A_RDONLY));
            // day 6 and month 5 become DateTime(2024, 5, 6, 7, 8, 9) as the folder's last write
            // time.
            Assert.Equal(new DateTime(2024, 5, 6, 7, 8, 9), Directory.GetLastWriteTime(Term("A/LOGS")));
            var info = new FLK_FINFOEX();
            Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\\LOGS", info);
            // A folder reports FLK_A_SUBDIR together with the attributes given to FLKMakeDir.
            Assert.Equal(Def.FLK_A_SUBDIR | Def.FLK_A_RDONLY, info.atr);
        }

        [Fact]
        public void ListsFilesAndChangesTheirInfo()
        {
            File.SetLastWriteTime(Term("A/a.txt", "1"), new DateTime(2023, 1, 2, 3, 4, 5));
            Term("A/b.txt", "22");
            var info = new FLK_FINFOEX();
            Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\\*.txt", info));
            Assert.Equal("A:\\a.txt", Text(info.name));
            // A plain file with default attributes reports atr 0. The date fields come from its
            // last write time, and size is its byte count.
            Assert.Equal(new[] { 2, 1, 2023, 3, 4, 5, 1, 0 }, new int[] { info.day, info.month, info.year, info.hour, info.min, info.sec, info.size, info.atr });
            // FLK_GET_NEXT with a null pattern continues the search begun by the FLK_GET_FIRST
            // call.
            Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_NEXT, null, info));
            Assert.Equal("A:\\b.txt", Text(info.name));
            Assert.Equal(2, info.size);

            info.year = 2022;
            info.atr = Def.FLK_A_RDONLY;
            // The file is picked by info.name, which still holds A:\b.txt from the last
            // FLK_GET_NEXT. Changing only year moves the file's date to 2022.
            Assert.Equal(Def.FLK_OK, Api.FLKSetFileInfoEx(h, info));
            Assert.Equal(2022, File.GetLastWriteTime(Term("A/b.txt")).Year);
            // b.txt was the last match, so the search is exhausted; the set call in between does
            // not restart it.
            Assert.Equal(Def.FLK_NG, Api.FLKGetFileInfoEx(h, Def.FLK_GET_NEXT, null, info));
            Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\\b.txt", info);
            Assert.Equal(Def.FLK_A_RDONLY, info.atr);
        }

        [Fact]
        public void NonAsciiNameRoundTripsThroughFileInfo()
        {
            // A Japanese name checks that non-ASCII names survive both the read into the char
            // buffer and the write back.
            Term("A/データ.txt", "d");
            var info = new FLK_FINFOEX();
            Assert.Equal(Def.FLK_OK, Api.FLKGetFileInfoEx(h, Def.FLK_GET_FIRST, "A:\\データ.txt", info));
            Assert.Equal("A:\\データ.txt", Text(info.name));
            info.year = 2021;
            Assert.Equal(Def.FLK_OK, Api.FLKSetFileInfoEx(h, info));
            Assert.Equal(2021, File.GetLastWriteTime(Term("A/データ.txt")).Year);
        }

        [Fact]
        public void SetsAndReadsClockAndRefusesOtherModes()
        {
            var set = new FLK_DATETIME { day = 31, month = 12, year = 2030, hour = 23, min = 59, sec = 0 };
            Assert.Equal(Def.FLK_OK, Api.FLKDateTime(h, Def.FLK_SET_MODE, set));
            var now = new FLK_DATETIME();
            Assert.Equal(Def.FLK_OK, Api.FLKDateTime(h, Def.FLK_GET_MODE, now));
            Assert.Equal(new[] { 31, 12, 2030, 23, 59 }, new int[] { now.day, now.month, now.year, now.hour, now.min });
            // The clock keeps running between the set and the get, so up to two seconds may pass.
            Assert.InRange(now.sec, 0, 2);
            // Mode 3 is neither FLK_SET_MODE nor FLK_GET_MODE and is refused with FLK_PRM.
            Assert.Equal(Def.FLK_PRM, Api.FLKDateTime(h, 3, now));
        }

        [Fact]
        public void ReadsDiskSizeFreeRoomAndState()
        {
            Term("A/big.bin", new string('x', 1000));
            var disk = new FLK_DINFO();
            Assert.Equal(Def.FLK_OK, Api.FLKGetDiskInfo(h, (byte)'A', disk));
            // The drive reports 16 << 20 = 16777216 bytes, and free room is that minus the 1000
            // bytes of big.bin. Drive B has no folder, so it is expected to report
            // FLK_DINFO_NODISK.
            Assert.Equal(new[] { 16 << 20, (16 << 20) - 1000, Def.FLK_DINFO_NORMAL }, new[] { disk.size, disk.freex, disk.status });
            Api.FLKGetDiskInfo(h, (byte)'B', disk);
            Assert.Equal(Def.FLK_DINFO_NODISK, disk.status);
        }

        [Fact]
        public void ReadsSystemInformation()
        {
            var sys = new FLK_SYSINFO();
            Assert.Equal(Def.FLK_OK, Api.FLKGetSysInfo(h, sys));
            Assert.Equal(new[] { 0x0102, 3, 4, 5, 6, 7 }, new int[] { sys.id, sys.ftpver, sys.code[0], sys.code[1], sys.code[2], sys.model });
        }

        [Fact]
        public void ShowsMessageAndBeeps()
        {
            Assert.Equal(Def.FLK_OK, Api.FLKMsgSend(h, "HELLO"));
            Assert.Equal(Def.FLK_OK, Api.FLKBeep(h));
            // The message and the beep are each expected as one line in display.log in the
            // terminal folder.
            Assert.Equal(new[] { "HELLO", "BEEP" }, File.ReadAllLines(Term("display.log")));
        }

        [Fact]
        public void ServesTerminalRequestsInPcRunMode()
        {
            IntPtr run = Open(Def.FLK_MODE_PC);
            Term("A/up.txt", "up");
            string script = Pc("run.txt", "RECV " + Pc("down.txt", "down") + " A:\\\nSEND A:\\up.txt " + pc + "\nEND\n");
            Assert.Equal(Def.FLK_OK, Api.FLKIdle(run, script));
            var kinds = new List<short>();
            short kind = 0;
            // Each FLKCmdRecv returns one request kind. The loop runs until a kind other than
            // FLK_RECV_IDLE, so the two script commands give two IDLE kinds and then END.
            do
            {
                Assert.Equal(Def.FLK_OK, Api.FLKCmdRecv(run, ref kind, IntPtr.Zero));
                kinds.Add(kind);
            } while (kind == Def.FLK_RECV_IDLE);
            Assert.Equal(new[] { Def.FLK_RECV_IDLE, Def.FLK_RECV_IDLE, Def.FLK_RECV_END }, kinds);
            Assert.Equal("down", File.ReadAllText(Term("A/down.txt")));
            Assert.Equal("up", File.ReadAllText(Pc("up.txt")));

            File.Delete(Pc("up.txt"));
            // With no script, requests are read from requests.txt in the terminal folder. Deleting
            // up.txt first proves the file is copied again.
            Term("requests.txt", "SEND A:\\up.txt " + pc + "\n");
            Assert.Equal(Def.FLK_OK, Api.FLKIdle(run, IntPtr.Zero));
            Assert.Equal(Def.FLK_OK, Api.FLKCmdRecv(run, ref kind, IntPtr.Zero));
            Assert.Equal(Def.FLK_RECV_END, kind);
            Assert.True(File.Exists(Pc("up.txt")));
            // Only this PC-mode handle is closed here; Dispose closes h.
            Api.FLKClose(run, Def.FLK_CLOSE_NORMAL);
        }
    }
}
