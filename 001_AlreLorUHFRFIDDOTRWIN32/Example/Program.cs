// An example caller of part 001's DOTR_Util: connects to a DOTR reader on the port given,
// runs an inventory and prints the tags, reads the TID memory of each tag that answers and
// disconnects.
// Start: DotrExample.exe COM3   (under Mono, see the README's "Part 001 example")
using System;
using System.Threading;
using AlreLor.UHF_RFID.DOTR_WIN32;

namespace DotrExample
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: DotrExample <port>");
                return 2;
            }
            var util = new DOTR_Util();
            // Mono never raises SerialPort.DataReceived, which DOTR_Util receives by; the pump does.
            if (Type.GetType("Mono.Runtime") != null)
                SerialStubs.SerialEventPump.Start(util);

            if (!util.Connect(args[0]))
            {
                Console.Error.WriteLine("no DOTR reader on " + args[0]);
                return 1;
            }
            Console.WriteLine("connected to " + args[0]);

            // Tags come as events while the reader runs the inventory (1000 ms), each one once.
            util.IsNoRepeat = true;
            util.InventoryEPC += (port, epc) => Console.WriteLine("tag " + epc);
            util.InventoryTag(false, enMaskFlag.None, 1000);
            Thread.Sleep(1500);

            // Each tag that answers the read gives 4 words of its TID bank, a line each.
            var read = new ManualResetEvent(false);
            util.ReadTagData += (port, data, epc) => { Console.WriteLine("tag " + epc + " TID " + data); read.Set(); };
            util.ClearAccessEPCList();
            var access = new TagAccessParameter { MemoryBank = enMemoryBank.TID, WordOffset = 0, WordCount = 4 };
            if (!util.ReadTag(access, true, enMaskFlag.None, 1000) || !read.WaitOne(3000))
                Console.WriteLine("no tag read");

            util.Disconnect();
            SerialStubs.SerialEventPump.Stop();
            return 0;
        }
    }
}
