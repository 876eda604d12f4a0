/*
 * Reads a firmware package, taken from the first argument or from sample.fwpkg beside the program,
 * validates it and prints its header and section sizes. It then runs the update protocol against a
 * Device object. The Device records each data block at its address and queues its answers onto a
 * hidden control's thread. That thread's messages are pumped until the protocol leaves its started
 * states. The exit code is 0 only when the package validates and the device memory, read in
 * address order, equals the section bytes laid end to end.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using renviza.Stubs;

namespace renviza.Example
{
    static class Program
    {
        /// <summary>Loads a package, updates the stand-in device with it and checks the device memory.</summary>
        static int Main(string[] args)
        {
            string file = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.fwpkg");
            using (var pkg = new FwUpdatePkgManagerNET(File.ReadAllBytes(file)))
            {
                if (!pkg.Validate())
                {
                    Console.WriteLine("{0} is not a valid package.", file);
                    return 1;
                }
                Console.WriteLine("Firmware id 0x{0:X4}, {1} bytes per address, address increment {2}",
                    pkg.GetFirmwareId(), pkg.GetBytesPerAddress(), pkg.GetAddressIncrement());
                for (int i = 0; i < pkg.SectionsCount(); i++)
                    Console.WriteLine("Section {0}: {1} bytes", i, pkg.GetSectionBytesCount(i));

                // The protocol's answers and timer expiries run on this hidden control's thread.
                var disp = new Control();
                // Reading Handle creates the window now, since BeginInvoke in Device needs one
                // before the first answer is queued.
                IntPtr handle = disp.Handle;
                var device = new Device(disp);
                // prot is null here because the send lambda reads it, and the lambda runs only
                // once Start sends, after prot is assigned.
                FwUpdateProtocolNET prot = null;
                SendFunctionDelegate send = (ecmd, data) =>
                {
                    Console.WriteLine("Packet 0x{0:X2}, progress {1}%{2}", ecmd, (int)(prot.GetProgressFraction() * 100),
                        prot.IsErasingSector() ? ", device erasing" : "");
                    return device.Send(ecmd, data);
                };
                using (prot = new FwUpdateProtocolNET(send, disp, 500))
                {
                    // Answers reach the receive handler through BeginInvoke, so they are handled
                    // only when DoEvents pumps messages in the loop below.
                    device.Answer = prot.Receive_Packet_Handler;
                    prot.SetUpdatePkgManager(pkg);
                    prot.Start(true);
                    // In the native states, started runs from Started through
                    // WaitingForQueryReply. The loop therefore ends on Finished, after
                    // ResetRequest is sent, or on Aborted, after a third send goes unanswered.
                    while (prot.IsStarted())
                    {
                        Application.DoEvents();
                        Thread.Sleep(1);
                    }
                    Console.WriteLine("Progress {0}%, end state {1}", (int)(prot.GetProgressFraction() * 100), prot.GetState());
                }
                // Memory is a SortedDictionary keyed by block address, so flattening it yields
                // bytes in address order. With sections at rising addresses this matches the
                // sections' data concatenated.
                bool match = device.Memory.Values.SelectMany(b => b)
                    .SequenceEqual(Enumerable.Range(0, pkg.SectionsCount()).SelectMany(pkg.GetSectionData));
                Console.WriteLine(match ? "The device memory matches the package." : "The device memory does not match the package.");
                return match ? 0 : 1;
            }
        }
    }
}
