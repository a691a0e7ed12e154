/*
 * Finds the network adapters, opens one for EthercatBus, gives the slaves their station addresses
 * and reads or writes slave objects through CoE SDO mailbox transfers. GetNICNames fills
 * mNicNames, which OpenNIC indexes into, so it must run first. GetDllDir sets mCurDllDir, which
 * GetSlaveCfg reads. GetSlaveCfg fills mSlaveCfg, which ec_setupnic uses, so these run in that
 * order. SDOr and SDOw first call CheckSlave, then build 8-byte requests with SdoHeader and pass
 * each one through SdoExchange to EthercatBus.ec_mbxsendreceive. Every SDO step reports a failure
 * as a negative code.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace EthercatCom
{
    public partial class EthercatMaster
    {
        private const string SlaveCfgFileName = "EthercatSlaves.cfg";

        // Adapter names as WinPcap opens them, in the order GetInterfacesName listed them.
        private readonly List<string> mNicNames = new List<string>();
        // Configured station address of each slave, in bus order.
        private readonly List<ushort> mSlaveCfg = new List<ushort>();
        /// <summary>
        /// Steps through 1 to 7 in SdoExchange (7 % 7 + 1 gives 1 again) and goes in the high
        /// nibble of mailbox byte 5. ec_mbxsendreceive compares only the low nibble, so the counter
        /// does not affect whether a reply is accepted.
        /// </summary>
        private byte mMbxCounter;

        /// <summary>
        /// Returns -1 on failure, before anything is cleared, so both lists then keep their earlier
        /// contents. Otherwise it returns the adapter count. Both lists are filled in the same
        /// order, so an index picked from ListStr can be passed to OpenNIC.
        /// </summary>
        private unsafe int GetNICNames(ref List<string> ListStr)
        {
            pcap_if* alldevs;
            sbyte* errbuf = stackalloc sbyte[256];
            // The explicit terminator is needed because the native call reads a NUL-terminated
            // string from the pinned array.
            byte[] source = Encoding.ASCII.GetBytes("rpcap://\0");
            fixed (byte* src = source)
            {
                if (EthercatBus.pcap_findalldevs_ex((sbyte*)src, null, &alldevs, errbuf) == -1)
                    return -1;
            }
            ListStr.Clear();
            mNicNames.Clear();
            for (pcap_if* d = alldevs; d != null; d = d->next)
            {
                mNicNames.Add(new string(d->name));
                ListStr.Add(d->description != null ? new string(d->description) : new string(d->name));
            }
            // The names were already copied into managed strings, so the native list can be freed
            // here.
            EthercatBus.pcap_freealldevs(alldevs);
            return ListStr.Count;
        }

        /// <summary>
        /// Finds the folder of the packet driver library: beside this assembly, else the system folder.
        /// </summary>
        private int GetDllDir()
        {
            string[] dirs = { Path.GetDirectoryName(typeof(EthercatMaster).Assembly.Location), Environment.SystemDirectory };
            foreach (string dir in dirs)
            {
                if (string.IsNullOrEmpty(dir))
                    continue;
                if (File.Exists(Path.Combine(dir, "wpcap.dll")) || File.Exists(Path.Combine(dir, "libwpcap.so")))
                {
                    mCurDllDir = dir;
                    return 1;
                }
            }
            // When this is left empty, GetSlaveCfg's Path.Combine yields just the file name, which
            // resolves against the current directory.
            mCurDllDir = "";
            return 0;
        }

        /// <summary>
        /// Reads the shared application data folder from the registry.
        /// </summary>
        private int GetRegistryDir()
        {
            mCurRegistryDir = "";
            using (Microsoft.Win32.RegistryKey reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"))
            {
                // A missing key gives null, and a value that is not a string gives null through
                // the as cast. Both return 0 with the folder left empty.
                string dir = reg == null ? null : reg.GetValue("Common AppData") as string;
                if (string.IsNullOrEmpty(dir))
                    return 0;
                mCurRegistryDir = dir;
            }
            return 1;
        }

        /// <summary>
        /// Reads the station address of each slave, in bus order, from the configuration file beside
        /// the driver library. Returns how many were read; a line that is no address throws.
        /// </summary>
        private int GetSlaveCfg()
        {
            mSlaveCfg.Clear();
            string file = Path.Combine(mCurDllDir, SlaveCfgFileName);
            if (!File.Exists(file))
                return 0;
            foreach (string line in File.ReadAllLines(file))
            {
                // Text after a semicolon is ignored and blank lines are skipped. For example,
                // "1001 ; drive" adds 1001. A value above 65535 makes ushort.Parse throw.
                string text = line.Split(';')[0].Trim();
                if (text.Length > 0)
                    mSlaveCfg.Add(ushort.Parse(text));
            }
            return mSlaveCfg.Count;
        }

        private unsafe int OpenNIC(byte InterfaceNb)
        {
            // With an empty mNicNames every index is rejected, so GetNICNames has to have filled
            // it first.
            if (InterfaceNb >= mNicNames.Count)
                return -1;
            sbyte* errbuf = stackalloc sbyte[256];
            byte[] name = Encoding.ASCII.GetBytes(mNicNames[InterfaceNb] + "\0");
            pcap* handle;
            fixed (byte* src = name)
            {
                // promiscuous, no capture of our own frames, most responsive
                handle = EthercatBus.pcap_open((sbyte*)src, 65536, 1 | 8 | 16, -1, null, errbuf);
            }
            if (handle == null)
                return -1;
            // Every frame that EthercatBus sends or receives goes through this shared handle until
            // CloseNIC clears it.
            EthercatBus.ec_handle = handle;
            return 1;
        }

        private unsafe int CloseNIC()
        {
            if (EthercatBus.ec_handle == null)
                return 0;
            EthercatBus.pcap_close(EthercatBus.ec_handle);
            // Clearing the handle makes ec_srconfirm return -1 instead of using a closed adapter.
            EthercatBus.ec_handle = null;
            return 1;
        }

        /// <summary>
        /// Counts the slaves on the bus and gives each its configured station address.
        /// </summary>
        private unsafe int ec_setupnic()
        {
            byte dummy = 0;
            // A broadcast read that every slave answers, so the work counter gives the slave count
            // (three slaves give 3). A missing reply gives -1, so the loop below does not run.
            int count = EthercatBus.ec_srconfirm(EthercatBus.EC_CMD_BRD, 0, 0, 1, &dummy, 100);
            // Slaves past the end of the configuration file keep no assigned address.
            for (int pos = 0; pos < count && pos < mSlaveCfg.Count; pos++)
            {
                ushort address = mSlaveCfg[pos];
                // Auto-increment addressing: position 2 is sent as 0xFFFE, and that slave is
                // reached when the count reaches zero. Register 0x10 takes the configured station
                // address. The work counter is not checked.
                EthercatBus.ec_srconfirm(EthercatBus.EC_CMD_APWR, (ushort)(-pos), 0x10, 2, &address, 100);
            }
            return count;
        }

        /// <summary>
        /// NodeID is used as the configured station address. Once a read of register 0x10 succeeds,
        /// the slave is marked and never read again here.
        /// </summary>
        private unsafe int CheckSlave(int NodeID)
        {
            if (mDeviceStatus != Ec_DeviceStatus.OPENED)
                return -10;
            if (NodeID < 0 || NodeID >= mSlaveConnected.Length)
                return -20;
            if (mSlaveConnected[NodeID] == 0)
            {
                ushort address = 0;
                if (EthercatBus.ec_FPRD((ushort)NodeID, 0x10, 2, &address) < 1)
                    return -20;
                mSlaveConnected[NodeID] = 1;
            }
            return 1;
        }

        /// <summary>
        /// Sends one SDO request (8 bytes) in a CoE mailbox and returns the slave's SDO reply in
        /// sdo. Returns 1, -500 with the abort code, or a negative mailbox error.
        /// </summary>
        private unsafe int SdoExchange(int NodeID, byte* request, byte* sdo, int TimeOut_s, ref uint AbortCode, ref uint SdoErr)
        {
            MailboxBuffer mbxOut, mbxIn;
            byte* o = (byte*)&mbxOut;
            EthercatBus.ec_clearmbx(&mbxOut);
            // Mailbox header length 10 covers the 2-byte CoE header and the 8 SDO bytes.
            o[0] = 10;
            mMbxCounter = (byte)(mMbxCounter % 7 + 1);
            // Low nibble 3 marks a CoE mailbox. For example, counter 2 gives 0x23.
            o[5] = (byte)(0x03 | (mMbxCounter << 4));
            // The high byte of the CoE header carries service 2, an SDO request.
            o[7] = 0x20;
            for (int i = 0; i < 8; i++)
                o[8 + i] = request[i];
            // The timeout is given in seconds, so it is converted to milliseconds.
            int res = EthercatBus.ec_mbxsendreceive((ushort)NodeID, &mbxOut, &mbxIn, TimeOut_s * 1000);
            if (res < 1)
            {
                // A zero result, which is a receive timeout, becomes -1, so every failure here is
                // negative.
                res = res < 0 ? res : -1;
                SdoErr = (uint)res;
                return res;
            }
            // The SDO bytes follow the 6-byte mailbox header and the 2-byte CoE header.
            byte* i8 = (byte*)&mbxIn + 8;
            for (int i = 0; i < 8; i++)
                sdo[i] = i8[i];
            if (sdo[0] == 0x80)
            {
                // The abort code is little-endian in bytes 4 to 7.
                AbortCode = (uint)(sdo[4] | (sdo[5] << 8) | (sdo[6] << 16) | (sdo[7] << 24));
                return -500;
            }
            return 1;
        }

        /// <summary>
        /// For example, Index 0x1018 and SubIndex 2 give bytes 4x, 0x18, 0x10, 0x02, followed by
        /// four zeros.
        /// </summary>
        private static unsafe void SdoHeader(byte* request, byte command, int Index, int SubIndex)
        {
            for (int i = 0; i < 8; i++)
                request[i] = 0;
            request[0] = command;
            request[1] = (byte)Index;
            request[2] = (byte)(Index >> 8);
            request[3] = (byte)SubIndex;
        }

        private int SdoFail(int code, ref uint SdoErr)
        {
            SdoErr = (uint)code;
            return code;
        }

        /// <summary>
        /// Reads an object from a slave (CoE SDO upload, expedited or segmented). Data is replaced by
        /// the bytes read. Returns the count read, -500 with the slave's abort code in AbortCode, or
        /// another negative code (also given in SdoErr).
        /// </summary>
        public unsafe int SDOr(int NodeID, int Index, int SubIndex, int NbBytes, ref byte[] Data, ref uint AbortCode, int TimeOut_s, ref uint SdoErr)
        {
            byte* request = stackalloc byte[8];
            byte* reply = stackalloc byte[8];
            AbortCode = 0;
            SdoErr = 0;
            int res = CheckSlave(NodeID);
            if (res < 0)
                return SdoFail(res, ref SdoErr);
            // 0x40 starts an upload. The mask at the next check expects the upload-response
            // specifier 0x40.
            SdoHeader(request, 0x40, Index, SubIndex);
            res = SdoExchange(NodeID, request, reply, TimeOut_s, ref AbortCode, ref SdoErr);
            if (res < 0)
                return res;
            if ((reply[0] & 0xE0) != 0x40)
                return SdoFail(-501, ref SdoErr);
            byte[] result;
            if ((reply[0] & 0x02) != 0)
            {
                // expedited: the size bit gives 4 - n bytes
                int size = (reply[0] & 0x01) != 0 ? 4 - ((reply[0] >> 2) & 0x03) : 4;
                result = new byte[size];
                for (int i = 0; i < size; i++)
                    result[i] = reply[4 + i];
            }
            else
            {
                // The announced size is used only for the progress report. The loop ends on the
                // last-segment bit, not on this count.
                uint total = (uint)(reply[4] | (reply[5] << 8) | (reply[6] << 16) | (reply[7] << 24));
                List<byte> bytes = new List<byte>();
                byte toggle = 0;
                bool last = false;
                while (!last)
                {
                    SdoHeader(request, (byte)(0x60 | toggle), 0, 0);
                    res = SdoExchange(NodeID, request, reply, TimeOut_s, ref AbortCode, ref SdoErr);
                    if (res < 0)
                        return res;
                    // The reply's toggle bit must match the request's, or a repeated or skipped
                    // segment would be taken as new data.
                    if ((reply[0] & 0xE0) != 0 || (reply[0] & 0x10) != toggle)
                        return SdoFail(-501, ref SdoErr);
                    // Bits 1 to 3 give the unused bytes. For example, 0x0B gives n = 5, so 2 data
                    // bytes, and bit 0 marks it as the last segment.
                    int count = 7 - ((reply[0] >> 1) & 0x07);
                    for (int i = 0; i < count; i++)
                        bytes.Add(reply[1 + i]);
                    last = (reply[0] & 0x01) != 0;
                    // Remaining is clamped at zero when more bytes arrive than announced.
                    mReportSdo.FireSdoProgress_Src(total, total > bytes.Count ? total - (uint)bytes.Count : 0, bytes.Count == count, last);
                    toggle ^= 0x10;
                }
                result = bytes.ToArray();
            }
            Data = result;
            if (DelayAfterAPRD_ms > 0)
                Thread.Sleep(DelayAfterAPRD_ms);
            return result.Length;
        }

        /// <summary>
        /// Writes NbBytes of Data to an object of a slave (CoE SDO download, expedited up to 4 bytes,
        /// segmented beyond). Returns the count written, -500 with the slave's abort code in
        /// AbortCode, or another negative code (also given in SdoErr).
        /// </summary>
        public unsafe int SDOw(int NodeID, int Index, int SubIndex, int NbBytes, ref byte[] Data, ref uint AbortCode, int TimeOut_s, ref uint SdoErr)
        {
            byte* request = stackalloc byte[8];
            byte* reply = stackalloc byte[8];
            AbortCode = 0;
            SdoErr = 0;
            int res = CheckSlave(NodeID);
            if (res < 0)
                return SdoFail(res, ref SdoErr);
            if (NbBytes <= 4)
            {
                // Example: 2 bytes gives 0x23 | 0x08 = 0x2B, so the slave takes only bytes 4 and
                // 5. Data must hold at least NbBytes entries.
                SdoHeader(request, (byte)(0x23 | ((4 - NbBytes) << 2)), Index, SubIndex);
                for (int i = 0; i < NbBytes; i++)
                    request[4 + i] = Data[i];
            }
            else
            {
                // 0x21 announces a segmented download with its size, which is written
                // little-endian in bytes 4 to 7.
                SdoHeader(request, 0x21, Index, SubIndex);
                request[4] = (byte)NbBytes;
                request[5] = (byte)(NbBytes >> 8);
                request[6] = (byte)(NbBytes >> 16);
                request[7] = (byte)(NbBytes >> 24);
            }
            res = SdoExchange(NodeID, request, reply, TimeOut_s, ref AbortCode, ref SdoErr);
            if (res < 0)
                return res;
            if (reply[0] != 0x60)
                return SdoFail(-501, ref SdoErr);
            byte toggle = 0;
            // This loop runs only for segmented downloads. Example with 10 bytes: the first
            // segment sends 7 bytes with header 0x00, and the second sends 3 bytes with header
            // 0x19 (toggle, n = 4, last). The expected replies are 0x20 and then 0x30.
            for (int sent = 0; NbBytes > 4 && sent < NbBytes; toggle ^= 0x10)
            {
                int count = Math.Min(7, NbBytes - sent);
                bool last = sent + count == NbBytes;
                SdoHeader(request, (byte)(toggle | ((7 - count) << 1) | (last ? 1 : 0)), 0, 0);
                for (int i = 0; i < count; i++)
                    request[1 + i] = Data[sent + i];
                res = SdoExchange(NodeID, request, reply, TimeOut_s, ref AbortCode, ref SdoErr);
                if (res < 0)
                    return res;
                if (reply[0] != (0x20 | toggle))
                    return SdoFail(-501, ref SdoErr);
                // Reports the bytes still to send after this segment. The first-segment flag is
                // true only while sent is 0.
                mReportSdo.FireSdoProgress_Src((uint)NbBytes, (uint)(NbBytes - sent - count), sent == 0, last);
                sent += count;
            }
            if (DelayAfterAPWR_ms > 0)
                Thread.Sleep(DelayAfterAPWR_ms);
            return NbBytes;
        }
    }
}
