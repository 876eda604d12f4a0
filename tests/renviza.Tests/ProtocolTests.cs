/*
 * Tests for FwUpdateProtocolNET. They feed it answers either by calling its receive and timer
 * handlers directly or through the Device stub, and they record every outgoing packet to check its
 * command, sequence number and payload. Each test builds its protocol through Start over one
 * shared, validated two-section package. Dispose then frees the protocol, the package and the
 * dispatch control, so each test must assign prot. Pump runs the message loop for tests that need
 * timer work routed through disp.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using renviza.Stubs;
using Xunit;
using static renviza.FwUpdateProtocolNET.UploadState;

namespace renviza.Tests
{
    public class ProtocolTests : IDisposable
    {
        readonly Control disp = new Control();
        /// <summary>
        /// 2 bytes per address with increment 1: the 100 bytes at 0x1000 span 50 addresses, and the
        /// 10 at 0x8000 span five.
        /// </summary>
        readonly FwUpdatePkgManagerNET pkg = new FwUpdatePkgManagerNET(PackageTests.Package(2, 1,
            (0x1000, PackageTests.Bytes(100, 3)), (0x8000, PackageTests.Bytes(10, 9))));
        readonly List<(byte cmd, uint seq, byte[] data)> sent = new List<(byte, uint, byte[])>();
        FwUpdateProtocolNET prot;

        public ProtocolTests()
        {
            // Reading Handle creates the control's window on the test thread, so work posted to
            // disp runs when Application.DoEvents is called.
            IntPtr handle = disp.Handle;
            pkg.Validate();
        }

        public void Dispose()
        {
            prot.Dispose();
            pkg.Dispose();
            disp.Dispose();
        }

        /// <summary>A started protocol whose packets are recorded, then given to device when there is one.</summary>
        FwUpdateProtocolNET Start(int timeout = Timeout.Infinite, Device device = null)
        {
            prot = new FwUpdateProtocolNET((cmd, data) =>
            {
                // The sequence number is read from the first 4 bytes of each payload.
                sent.Add((cmd, BitConverter.ToUInt32(data, 0), data));
                // Without a device every send succeeds, and answers come only from the test.
                return device == null || device.Send(cmd, data);
            }, disp, timeout);
            // Device replies go straight back into the protocol, closing the loop.
            if (device != null) device.Answer = prot.Receive_Packet_Handler;
            prot.SetUpdatePkgManager(pkg);
            Assert.True(prot.Start(true));
            return prot;
        }

        /// <summary>
        /// Echoes the latest sent sequence number, which is the one the protocol accepts, followed
        /// by the extra bytes.
        /// </summary>
        bool Answer(byte cmd, params byte[] extra) =>
            prot.Receive_Packet_Handler(cmd, BitConverter.GetBytes(sent.Last().seq).Concat(extra).ToArray());

        void Pump(Func<bool> until)
        {
            // Stops after 1000 rounds of about 5 ms, so a stalled protocol fails the assertions
            // that follow instead of hanging.
            for (int i = 0; i < 1000 && !until(); i++)
            {
                Application.DoEvents();
                Thread.Sleep(5);
            }
        }

        [Fact]
        public void AnUpdateThroughTheDeviceEndsFinishedWithItsMemoryEqualToTheSections()
        {
            var device = new Device(disp);
            Start(200, device);
            Pump(() => !prot.IsStarted());
            Assert.Equal(Finished, prot.GetState());
            Assert.Equal(1.0, prot.GetProgressFraction());
            Assert.Equal(PackageTests.Bytes(100, 3).Concat(PackageTests.Bytes(10, 9)), device.Memory.Values.SelectMany(b => b));
            // Blocks hold 64 bytes (32 addresses), so the first section lands at 0x1000 and
            // 0x1020, and the second lands at 0x8000.
            Assert.Equal(new uint[] { 0x1000, 0x1020, 0x8000 }, device.Memory.Keys.Take(2).Append(device.Memory.Keys.Last()));
            // Command 1 precedes each section and 2 carries the blocks. Command 4 goes twice with
            // the same sequence 6 as a resend, and 5 goes last.
            Assert.Equal(new byte[] { 1, 2, 2, 1, 2, 3, 4, 4, 5 }, sent.Select(p => p.cmd));
            Assert.Equal(new uint[] { 0, 1, 2, 3, 4, 5, 6, 6, 7 }, sent.Select(p => p.seq));
            // After the sequence number comes the section start 0x8000, then the firmware id
            // 0x4A21.
            Assert.Equal(new byte[] { 0x00, 0x80, 0, 0, 0x21, 0x4A }, sent[3].data.Skip(4));
            // The next sequence number is one past the last packet's 7. The last answer taken was
            // for sequence 6.
            Assert.Equal(8u, prot.SequenceNumber);
            Assert.Equal(6u, prot.LastReceivedSequenceNumber);
            Assert.Equal(0x8000u, prot.LastAddress);
            Assert.Equal(0x1020u, prot.PrevAddress);
        }

        [Fact]
        public void OnlyTheAwaitedAnswerIsTaken()
        {
            Start();
            // A wrong sequence number, or the right one with a command the state does not await,
            // is refused without a state change or a new packet.
            Assert.False(prot.Receive_Packet_Handler(6, BitConverter.GetBytes(sent.Last().seq + 1)));
            Assert.False(Answer(0x84, 0));
            Assert.Equal(WaitingForStartAck, prot.GetState());
            Assert.Single(sent);
            Assert.True(Answer(6));
            Assert.Equal(WaitingForBlockAck, prot.GetState());
            Assert.Equal(0u, prot.LastReceivedSequenceNumber);
            // The acknowledgement for sequence 0 triggered the first block packet at sequence 1,
            // so 2 comes next.
            Assert.Equal(2u, prot.SequenceNumber);
        }

        [Fact]
        public void AnErasingReplyKeepsWaitingForTheQueryReply()
        {
            Start();
            while (sent.Last().cmd != 4) Assert.True(Answer(6));
            // A trailing 1 reports erasing, and the protocol keeps waiting.
            Assert.True(Answer(0x84, 1));
            Assert.True(prot.IsErasingSector());
            Assert.Equal(WaitingForQueryReply, prot.GetState());
            // An expiry while erasing resends the identical query.
            prot.ReplyTimer_Expired_Handler();
            Assert.Equal(sent[sent.Count - 2].data, sent.Last().data);
            // A trailing 0 ends the erasing, sends command 5 and completes.
            Assert.True(Answer(0x84, 0));
            Assert.False(prot.IsErasingSector());
            Assert.Equal(5, sent.Last().cmd);
            Assert.True(prot.IsCompleted());
        }

        [Fact]
        public void ExpiryResendsTheSamePacketAndTheExpiryAfterTheThirdSendAborts()
        {
            Start();
            Answer(6);
            // Each expiry resends the block packet unchanged, at sequence 1.
            prot.ReplyTimer_Expired_Handler();
            prot.ReplyTimer_Expired_Handler();
            Assert.Equal(new[] { 1u, 1u, 1u }, sent.Skip(1).Select(p => p.seq));
            Assert.All(sent.Skip(1), p => Assert.Equal(sent[1].data, p.data));
            Assert.True(prot.IsStarted());
            // The expiry after the third send aborts. After that, answers are refused and expiries
            // send nothing.
            prot.ReplyTimer_Expired_Handler();
            Assert.True(prot.IsAborted());
            Assert.False(Answer(6));
            prot.ReplyTimer_Expired_Handler();
            Assert.Equal(4, sent.Count);
        }

        [Fact]
        public void ASilentDeviceIsMetByTheTimerThroughDisp()
        {
            // With a 50 ms timeout and no answers, the start packet goes out three times at
            // sequence 0 before the abort.
            Start(50);
            Pump(() => prot.IsAborted());
            Assert.True(prot.IsAborted());
            Assert.Equal(new byte[] { 1, 1, 1 }, sent.Select(p => p.cmd));
            Assert.All(sent, p => Assert.Equal(0u, p.seq));
        }

        [Fact]
        public void ADisposedProtocolsTimerLeavesTheMemoryItFreedAlone()
        {
            // The second protocol waits forever, so any packet beyond its own start after 200 ms
            // could only come from the disposed protocol's 50 ms timer.
            Start(50).Dispose();
            sent.Clear();
            Start();
            Thread.Sleep(200);
            Application.DoEvents();
            Assert.Single(sent);
        }

        [Fact]
        public void AbortStopsTheUpdate()
        {
            Start();
            prot.Abort();
            Assert.Equal(Aborted, prot.GetState());
            Assert.False(Answer(6));
            prot.ReplyTimer_Expired_Handler();
            Assert.Single(sent);
        }

        [Fact]
        public void StartWithoutAValidatedPackageReturnsFalse()
        {
            // This package is never validated.
            using (var unchecked_pkg = new FwUpdatePkgManagerNET(PackageTests.Package(1, 1, (0, new byte[] { 1 }))))
            {
                prot = new FwUpdateProtocolNET((cmd, data) => true, disp, Timeout.Infinite);
                // First refusal: no package has been set.
                Assert.False(prot.Start(true));
                prot.SetUpdatePkgManager(unchecked_pkg);
                Assert.False(prot.Start(true));
                // Both refusals leave the protocol idle.
                Assert.True(prot.IsIdle());
            }
        }
    }
}
