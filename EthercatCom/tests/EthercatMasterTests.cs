/*
 * Checks EthercatMaster against a simulated adapter and slave, and checks the frame layout that
 * EthercatBus builds, through xUnit facts that each get a new master. The constructor points the
 * machine-wide "Common AppData" registry value at the test output folder, where EthercatSlaves.cfg
 * lies. Dispose closes the interface and puts the value, or the whole key, back as it was. Each
 * SDO test calls Open first, which lists the adapters before opening, and then uses the Read and
 * Write helpers. Parallel runs are turned off because every test rewrites the same registry value
 * and EthercatBus keeps its buffer length in a static field.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using EthercatCom;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EthercatCom.Tests
{
    public class EthercatMasterTests : IDisposable
    {
        /// <summary>
        /// Key whose "Common AppData" value the master reads to find its folder; with the value
        /// removed, listing fails with -6.
        /// </summary>
        private const string ShellFolders = @"Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders";
        /// <summary>
        /// Value found before the test, or null if there was none, so Dispose can restore it.
        /// </summary>
        private readonly object mSavedAppData;
        private readonly bool mHadShellFolders;
        /// <summary>
        /// xUnit builds a new instance for each fact, so every test starts with a master that has
        /// not been listed or opened.
        /// </summary>
        private readonly EthercatMaster mMaster = new EthercatMaster();

        public EthercatMasterTests()
        {
            // Existence is checked before CreateSubKey, since CreateSubKey would make the key and
            // the flag could no longer tell.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ShellFolders))
                mHadShellFolders = key != null;
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ShellFolders))
            {
                mSavedAppData = key.GetValue("Common AppData");
                key.SetValue("Common AppData", AppDomain.CurrentDomain.BaseDirectory);
            }
        }

        public void Dispose()
        {
            // Called whether or not the test opened the interface; its result is not checked.
            mMaster.CloseInterface();
            if (!mHadShellFolders)
            {
                // The key existed only because of the constructor, so it is removed whole; false
                // means no exception if it is already gone.
                Registry.LocalMachine.DeleteSubKeyTree(ShellFolders, false);
                return;
            }
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ShellFolders))
            {
                if (mSavedAppData == null)
                    key.DeleteValue("Common AppData", false);
                else
                    key.SetValue("Common AppData", mSavedAppData);
            }
        }

        private void Open()
        {
            List<string> names = new List<string>();
            // Listing must come before opening: without it OpenInterface gives -10.
            Assert.Equal(1, mMaster.GetInterfacesName(ref names));
            Assert.True(mMaster.OpenInterface(0, "0") >= 1);
        }

        private int Read(int index, int subIndex, out byte[] data, out uint abort)
        {
            data = new byte[1];
            abort = 0;
            uint sdoErr = 0;
            // data starts as one byte and comes back resized to the object's length, as the
            // 52-byte read of 0x1008 shows.
            return mMaster.SDOr(1, index, subIndex, 0, ref data, ref abort, 1, ref sdoErr);
        }

        private int Write(int index, int subIndex, byte[] data)
        {
            uint abort = 0, sdoErr = 0;
            // The byte count sent is always the full length of data.
            return mMaster.SDOw(1, index, subIndex, data.Length, ref data, ref abort, 1, ref sdoErr);
        }

        [Fact]
        public void ListingFindsTheAdapterAndAllowsOpening()
        {
            List<string> names = new List<string>();
            Assert.Equal(-10, mMaster.OpenInterface(0, "0"));
            Assert.Equal(1, mMaster.GetInterfacesName(ref names));
            Assert.Equal("EtherCAT stand-in adapter (simulated slave)", names[0]);
            Assert.Equal(Ec_DeviceStatus.CLOSED, mMaster.GetDeviceStatus);
        }

        [Fact]
        public void ListingFailsWithoutRegistryFolderOrSlaveConfiguration()
        {
            List<string> names = new List<string>();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ShellFolders))
                key.DeleteValue("Common AppData", false);
            // Without the folder value, listing gives -6 and the status stays UNTESTED instead of
            // becoming CLOSED.
            Assert.Equal(-6, mMaster.GetInterfacesName(ref names));
            Assert.Equal(Ec_DeviceStatus.UNTESTED, mMaster.GetDeviceStatus);

            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ShellFolders))
                key.SetValue("Common AppData", AppDomain.CurrentDomain.BaseDirectory);
            string cfg = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EthercatSlaves.cfg");
            // The real configuration is moved aside, and the finally block puts it back even when
            // an assertion fails.
            File.Move(cfg, cfg + ".bak");
            try
            {
                Assert.Equal(-3, mMaster.GetInterfacesName(ref names));
                File.WriteAllText(cfg, "slave one\n");
                // A configuration that exists but holds this one line gives -4 instead of -3, and
                // since listing failed, opening still gives -10.
                Assert.Equal(-4, mMaster.GetInterfacesName(ref names));
                Assert.Equal(-10, mMaster.OpenInterface(0, "0"));
            }
            finally
            {
                File.Delete(cfg);
                File.Move(cfg + ".bak", cfg);
            }
        }

        [Fact]
        public void OpenAndCloseChangeTheStatus()
        {
            Open();
            Assert.Equal(Ec_DeviceStatus.OPENED, mMaster.GetDeviceStatus);
            Assert.Equal(1, mMaster.CloseInterface());
            Assert.Equal(Ec_DeviceStatus.CLOSED, mMaster.GetDeviceStatus);
            // With one adapter listed, index 3 gives -1 and the status stays CLOSED.
            Assert.Equal(-1, mMaster.OpenInterface(3, "0"));
            Assert.Equal(Ec_DeviceStatus.CLOSED, mMaster.GetDeviceStatus);
        }

        [Fact]
        public void ExpeditedWriteIsReadBack()
        {
            Open();
            // Two bytes fit in one expedited transfer, and the return value is the byte count.
            Assert.Equal(2, Write(0x6040, 0, new byte[] { 0x0F, 0x01 }));
            Assert.Equal(2, Read(0x6040, 0, out byte[] data, out _));
            Assert.Equal(new byte[] { 0x0F, 0x01 }, data);
        }

        [Fact]
        public void SegmentedReadReportsProgressOnlyWhenAsked()
        {
            Open();
            List<string> events = new List<string>();
            mMaster.OnSdoProgress += (total, remaining, first, last) => events.Add($"{total} {remaining} {first} {last}");

            // The 52 bytes take ceil(52/7) = 8 segments, but events stay empty until
            // ReportSdoProgress is set.
            Assert.Equal(52, Read(0x1008, 0, out byte[] data, out _));
            Assert.Equal("EtherCAT stand-in slave, read in seven-byte segments", Encoding.ASCII.GetString(data));
            Assert.Empty(events);

            mMaster.ReportSdoProgress = true;
            Read(0x1008, 0, out data, out _);
            Assert.Equal(8, events.Count);
            // One event per segment: 52 − 7 = 45 bytes remain after the first and 52 − 49 = 3
            // after the seventh, and only the first and last events carry their flags.
            Assert.Equal("52 45 True False", events[0]);
            Assert.Equal("52 3 False False", events[6]);
            Assert.Equal("52 0 False True", events[7]);
        }

        [Fact]
        public void SegmentedWriteIsReadBackWithProgress()
        {
            Open();
            List<string> events = new List<string>();
            mMaster.ReportSdoProgress = true;
            mMaster.OnSdoProgress += (total, remaining, first, last) => events.Add($"{total} {remaining} {first} {last}");
            byte[] text = Encoding.ASCII.GetBytes("a sixteen-byte t");

            Assert.Equal(16, Write(0x2000, 1, text));
            // 16 bytes need three segments: 16 − 7 = 9 remain, then 2, then 0.
            Assert.Equal(new[] { "16 9 True False", "16 2 False False", "16 0 False True" }, events);
            Read(0x2000, 1, out byte[] data, out _);
            Assert.Equal(text, data);
        }

        [Fact]
        public void UnknownObjectGivesTheAbortCode()
        {
            Open();
            // A missing object gives -500 and passes the slave's abort code out through abort.
            Assert.Equal(-500, Read(0x1234, 0, out _, out uint abort));
            Assert.Equal(0x06020000u, abort);
        }

        [Fact]
        public void ReadWaitsTheCommandDelay()
        {
            Open();
            mMaster.EcCmdsDelay(300, 0);
            Stopwatch watch = Stopwatch.StartNew();
            Read(0x6040, 0, out _, out _);
            // After EcCmdsDelay(300, 0), a single read takes at least 300 ms by the stopwatch.
            Assert.True(watch.ElapsedMilliseconds >= 300);
        }

        [Fact]
        public unsafe void DatagramsAreLaidOutAsTheirCommentsSay()
        {
            byte* frame = stackalloc byte[64];
            byte* data = stackalloc byte[6];
            for (int i = 0; i < 6; i++)
                data[i] = (byte)(0xA0 + i);
            // The 0xEE filler makes any byte that the setup calls leave alone stand out from the
            // zeros they write.
            for (int i = 0; i < 64; i++)
                frame[i] = 0xEE;

            EthercatBus.ec_setupdatagram(frame, 4, 9, 0x1001, 0x0130, 4, data);
            // 32 = 14 Ethernet header + 2 EtherCAT header + 10 datagram header + 4 data + 2
            // working counter.
            Assert.Equal(32, EthercatBus.ec_txbuflength);
            // 4 + 4108 = 0x1010: length 16 (10 + 4 + 2) in the low bits and type 1 in bits 12 to
            // 15.
            Assert.Equal(4 + 4108, *(ushort*)(frame + 14));
            Assert.Equal(4, frame[16]);
            Assert.Equal(0x1001, *(ushort*)(frame + 18));
            Assert.Equal(0xA3, frame[29]);
            // The working counter after the 4 data bytes (26 to 29) is zeroed.
            Assert.Equal(0, frame[30] | frame[31]);

            // The new datagram starts at 32, where the first one ended; its data begins at 42,
            // which is 28 when counted after the 14-byte Ethernet header.
            Assert.Equal(28, EthercatBus.ec_adddatagram(frame, 5, 10, false, 0x1002, 0x1400, 6, data));
            // 50 = 32 + 10 header + 6 data + 2 working counter.
            Assert.Equal(50, EthercatBus.ec_txbuflength);
            Assert.Equal(4 + 4108 + 12 + 6, *(ushort*)(frame + 14));
            // The first datagram's length word now has bit 15 set (0x8000 | 4), marking that
            // another datagram follows.
            Assert.Equal(0x8004, *(ushort*)(frame + 22));
            Assert.Equal(5, frame[32]);
            Assert.Equal(6, *(ushort*)(frame + 38));
            Assert.Equal(0xA0, frame[42]);
            Assert.Equal(0xA5, frame[47]);
            Assert.Equal(0, frame[48] | frame[49]);
        }

        [Fact]
        public unsafe void MailboxReplyOfAnotherTypeIsRefused()
        {
            Open();
            byte[] data = new byte[1];
            uint abort = 0, sdoErr = 0;
            mMaster.SDOr(1, 0x1000, 0, 0, ref data, ref abort, 1, ref sdoErr);

            MailboxBuffer request, reply;
            EthercatBus.ec_clearmbx(&request);
            byte* o = (byte*)&request;
            // Byte 0 is the low byte of the mailbox header's length word, and byte 5 is its type
            // byte.
            o[0] = 10;
            o[5] = 0x04; // not CoE: the slave answers with a mailbox error
            Assert.Equal(-263, EthercatBus.ec_mbxsendreceive(1, &request, &reply, 1000));
        }
    }
}
