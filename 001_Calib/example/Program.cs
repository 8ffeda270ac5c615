/*
 * Opens a serial link in HT mode at 9600 baud with 8 data bits, no parity and one stop bit, then
 * sends each file named after the port argument and reads the link status. It then lists every
 * entry under A:\ and prints the saved status last. The port handle from FLKOpen is passed to
 * every later call and closed at the end.
 */
using System;
using System.IO;
using static Calib.MoFlinkLibNet;

namespace Calib.Example
{
    // Usage: CalibExample.exe PORT FILE...
    // Opens an HT link on PORT, sends the FILEs to A:\, lists A:\, prints the transfer's status and closes.
    class Program
    {
        static int Main(string[] args)
        {
            var rsprm = new FLK_RSPRM { speed = Def.FLK_B9600, length = Def.FLK_CHAR8, parity = Def.FLK_PARI_NON, stop_bit = Def.FLK_STOP1 };
            IntPtr hPort = Api.FLKOpen(args[0], null, rsprm, Def.FLK_MODE_HT, IntPtr.Zero, 0);
            if (hPort == IntPtr.Zero)
            {
                Console.WriteLine("FLKOpen failed");
                return 1;
            }
            // Each send's result code is printed and the loop goes on after a failure. Relative
            // names are first resolved against the current folder with Path.GetFullPath.
            for (int i = 1; i < args.Length; i++)
                Console.WriteLine("FLKFileSend {0}: {1}", args[i], Api.FLKFileSend(hPort, Def.FLK_TRANS_NORMAL, Path.GetFullPath(args[i]), "A:\\", Def.FLK_PROTECT_VALID));
            var status = new FLK_STATUS();
            // The status is read here, before the listing, so the printed values come from the
            // sends rather than from the FLKGetFileInfoEx calls.
            Api.FLKReadStatus(hPort, status);

            var info = new FLK_FINFOEX();
            // The first call passes FLK_GET_FIRST with the pattern and later ones FLK_GET_NEXT.
            // The same info object is refilled for each entry, and the loop ends at the first
            // result other than FLK_OK.
            for (short mode = Def.FLK_GET_FIRST; Api.FLKGetFileInfoEx(hPort, mode, "A:\\*", info) == Def.FLK_OK; mode = Def.FLK_GET_NEXT)
                Console.WriteLine("{0,-24} {1:D4}-{2:D2}-{3:D2} {4:D2}:{5:D2}:{6:D2} {7,10}", new string(info.name).TrimEnd('\0'),
                    info.year, info.month, info.day, info.hour, info.min, info.sec, info.size);

            Console.WriteLine("status {0}, function {1}, last file {2} ({3} bytes, {4} of {5}), {6} bytes in all",
                status.status, status.function, new string(status.FileName).TrimEnd('\0'),
                status.file_size, status.file_count, status.total_count, status.total_size);
            // The exit code is 0 whatever the sends returned; only a failed open gives 1.
            Api.FLKClose(hPort, Def.FLK_CLOSE_NORMAL);
            return 0;
        }
    }
}
