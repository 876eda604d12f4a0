// Stand-in for the device that takes a firmware update (the device is hardware). It reads the
// host's packets, keeps each TransferData block's bytes at its address, and answers later on the
// wire Control's thread, as a device's answer arrives: Ack to StartTransfer, TransferData and
// EndTransfer, QueryReply to QueryProgress (1, erasing, the first time, then 0), nothing to
// ResetRequest.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace renviza.Stubs
{
    public class Device
    {
        /// <summary>Block address to the block's bytes.</summary>
        public readonly SortedDictionary<uint, byte[]> Memory = new SortedDictionary<uint, byte[]>();

        /// <summary>Where the answers go: the protocol's Receive_Packet_Handler.</summary>
        public SendFunctionDelegate Answer;

        readonly Control wire;
        int queries;

        public Device(Control wire)
        {
            this.wire = wire;
        }

        /// <summary>Takes one packet from the host; fits SendFunctionDelegate.</summary>
        public bool Send(byte ecmd, byte[] data)
        {
            byte[] sequence = data.Take(4).ToArray();
            switch (ecmd)
            {
                case 0x02:
                    Memory[BitConverter.ToUInt32(data, 4)] = data.Skip(8).ToArray();
                    Reply(0x06, sequence);
                    break;
                case 0x01:
                case 0x03:
                    Reply(0x06, sequence);
                    break;
                case 0x04:
                    Reply(0x84, sequence.Concat(new[] { (byte)(queries++ == 0 ? 1 : 0) }).ToArray());
                    break;
            }
            return true;
        }

        void Reply(byte ecmd, byte[] data)
        {
            wire.BeginInvoke(new Action(() => Answer(ecmd, data)));
        }
    }
}
