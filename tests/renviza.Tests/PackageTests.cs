/*
 * Tests for the package reader FwUpdatePkgManagerNET, run against packages built byte by byte so
 * that every header field, section and checksum is known ahead of time. Package and Bytes are
 * public and static because ProtocolTests builds its package with them too. Validate must run
 * before the values are read, and it must also succeed before SetStartAddress can move the reading
 * position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace renviza.Tests
{
    public class PackageTests
    {
        /// <summary>A package as PARTS.md lays it out, little-endian, with its checksum.</summary>
        public static byte[] Package(byte perAddress, byte increment, params (uint start, byte[] bytes)[] sections)
        {
            // The header is six bytes: the 0x4A21 word that GetFirmwareId returns, bytes per
            // address, address increment, then a two-byte section count.
            var b = new List<byte>(BitConverter.GetBytes((ushort)0x4A21)) { perAddress, increment };
            b.AddRange(BitConverter.GetBytes((ushort)sections.Length));
            foreach (var s in sections)
            {
                // Each section is a 4-byte start address, a 4-byte length and then its bytes, so a
                // section costs 8 bytes more than its data.
                b.AddRange(BitConverter.GetBytes(s.start));
                b.AddRange(BitConverter.GetBytes(s.bytes.Length));
                b.AddRange(s.bytes);
            }
            // The checksum is the sum of every earlier byte, cut to 16 bits by the ushort cast.
            b.AddRange(BitConverter.GetBytes((ushort)b.Sum(x => x)));
            return b.ToArray();
        }

        /// <summary>
        /// Bytes(10, 1) gives 7, 14, ..., 70; the byte cast wraps larger products.
        /// </summary>
        public static byte[] Bytes(int count, int seed) => Enumerable.Range(seed, count).Select(i => (byte)(i * 7)).ToArray();

        /// <summary>
        /// 6 header + (8 + 10) + (8 + 6) + 2 checksum = 40 bytes, of which 16 are section data.
        /// </summary>
        static readonly byte[] TwoSections = Package(2, 4, (0x100, Bytes(10, 1)), (0x2000, Bytes(6, 50)));

        [Fact]
        public void AValidPackageGivesBackItsValuesAndSections()
        {
            using (var pkg = new FwUpdatePkgManagerNET(TwoSections))
            {
                Assert.False(pkg.IsValidated());
                Assert.True(pkg.Validate());
                Assert.True(pkg.IsValidated());
                Assert.Equal(0x4A21, pkg.GetFirmwareId());
                Assert.Equal(2, pkg.GetBytesPerAddress());
                Assert.Equal(4, pkg.GetAddressIncrement());
                Assert.Equal(2, pkg.SectionsCount());
                Assert.Equal(Bytes(10, 1), pkg.GetSectionData(0));
                Assert.Equal(Bytes(6, 50), pkg.GetSectionData(1));
                Assert.Equal(16u, pkg.GetTotalBytes());
                Assert.Equal(0x100u, pkg.GetStartAddress());
                // The position starts at byte 0 of the first section, whose start 0x100 is the
                // start address.
                Assert.Equal(0u, pkg.GetCurrentByte());
                Assert.False(pkg.Eof());
            }
        }

        [Fact]
        public void AWrongChecksumOrACutShortPackageFailsValidate()
        {
            byte[] wrong = (byte[])TwoSections.Clone();
            // Flips the low bit of the checksum's high byte, so only the sum disagrees.
            wrong[wrong.Length - 1] ^= 1;
            // Drops the checksum and the second section's last data byte, then appends a checksum
            // that matches this shorter body: the sum agrees but the section still claims 6 bytes.
            // Take(7) keeps the header and one byte.
            byte[] body = TwoSections.Take(TwoSections.Length - 3).ToArray();
            byte[] cut = body.Concat(BitConverter.GetBytes((ushort)body.Sum(x => x))).ToArray();
            foreach (byte[] bad in new[] { wrong, cut, TwoSections.Take(7).ToArray() })
                using (var pkg = new FwUpdatePkgManagerNET(bad))
                {
                    Assert.False(pkg.Validate());
                    Assert.False(pkg.IsValidated());
                }
        }

        [Fact]
        public void SetStartAddressMovesOnlyToAnAddressThatASectionHolds()
        {
            using (var pkg = new FwUpdatePkgManagerNET(TwoSections))
            {
                pkg.Validate();
                // With 2 bytes per address and increment 4, the second section's 6 bytes are the
                // addresses 0x2000, 0x2004 and 0x2008. 0x2008 is 2 addresses in, which is 4 bytes,
                // and after the first section's 10 bytes that gives byte 14.
                Assert.True(pkg.SetStartAddress(0x2008));
                Assert.Equal(0x2008u, pkg.GetStartAddress());
                Assert.Equal(1, pkg.GetCurrentSection());
                Assert.Equal(14u, pkg.GetCurrentByte());
                // 0x2002 lies between address steps, 0x200C is one step past the last address, and
                // 0x50 comes before every section. Each refusal must leave the position at 0x2008
                // and byte 14.
                foreach (uint none in new uint[] { 0x2002, 0x200C, 0x50 })
                {
                    Assert.False(pkg.SetStartAddress(none));
                    Assert.Equal(0x2008u, pkg.GetStartAddress());
                    Assert.Equal(14u, pkg.GetCurrentByte());
                }
            }
        }
    }
}
