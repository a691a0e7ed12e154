using System;
using System.Runtime.InteropServices;

// WinPcap and EtherCAT structures used by EthercatBus, laid out as WinPcap (and the wpcap stand-in) hands them over.
[StructLayout(LayoutKind.Sequential)]
internal struct tm
{
    public int tm_sec, tm_min, tm_hour, tm_mday, tm_mon, tm_year, tm_wday, tm_yday, tm_isdst;
}

internal struct pcap
{
}

[StructLayout(LayoutKind.Sequential)]
internal struct pcap_pkthdr
{
    public int tv_sec;
    public int tv_usec;
    public uint caplen;
    public uint len;
}

[StructLayout(LayoutKind.Sequential)]
internal unsafe struct pcap_rmtauth
{
    public int type;
    public sbyte* username;
    public sbyte* password;
}

[StructLayout(LayoutKind.Sequential)]
internal unsafe struct pcap_if
{
    public pcap_if* next;
    public sbyte* name;
    public sbyte* description;
    public void* addresses;
    public uint flags;
}

[StructLayout(LayoutKind.Sequential)]
internal unsafe struct _iobuf
{
    public sbyte* _ptr;
    public int _cnt;
    public sbyte* _base;
    public int _flag;
    public int _file;
    public int _charbuf;
    public int _bufsiz;
    public sbyte* _tmpfname;
}

/// <summary>
/// One mailbox: 6-byte mailbox header, 2-byte CoE header and 8 bytes of SDO, plus spare room.
/// </summary>
internal unsafe struct MailboxBuffer
{
    public fixed byte data[22];
}

internal unsafe struct StringBuffer
{
    public fixed sbyte data[256];
}

/// <summary>
/// EtherCAT frame length word followed by the datagram header, as ec_setupdatagram writes it.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack = 1)]
internal struct ec_comt
{
    public ushort elength;
    public byte command;
    public byte index;
    public ushort ADP;
    public ushort ADO;
    public ushort dlength;
}

[StructLayout(LayoutKind.Sequential, Pack = 1)]
internal struct ec_mbxheadert
{
    public ushort length;
    public ushort address;
    public byte priority;
    public byte mbxtype;
}

internal partial class EthercatBus
{
    internal const byte EC_CMD_APRD = 1;
    internal const byte EC_CMD_APWR = 2;
    internal const byte EC_CMD_FPRD = 4;
    internal const byte EC_CMD_FPWR = 5;
    internal const byte EC_CMD_BRD = 7;
    // Slave's read mailbox (sync manager 1) and the status registers of both mailboxes.
    internal const ushort EC_MBXIN_ADDRESS = 5248;
    internal const ushort EC_REG_SM0STAT = 0x805;
    internal const ushort EC_REG_SM1STAT = 0x80D;

    internal static int ec_txbuflength;
    // Adapter opened by EthercatMaster.OpenNIC.
    internal static unsafe pcap* ec_handle;
    private static byte ec_idx;
    private static readonly byte[] ec_txbuf = new byte[1518];

    /// <summary>
    /// Sends one frame holding a single datagram and waits for it to come back from the bus. Data
    /// returned by the slaves is copied back into data. Returns the work counter, or -1 when no
    /// frame came back within the timeout.
    /// </summary>
    internal static unsafe int ec_srconfirm(byte com, ushort ADP, ushort ADO, ushort length, void* data, int timeout_ms)
    {
        if (ec_handle == null)
            return -1;
        byte idx = ec_idx++;
        fixed (byte* frame = ec_txbuf)
        {
            memset(frame, 0, (uint)ec_txbuf.Length);
            for (int i = 0; i < 6; i++)
            {
                frame[i] = 0xFF;
                frame[6 + i] = 0x01;
            }
            frame[12] = 0x88;
            frame[13] = 0xA4;
            ec_setupdatagram(frame, com, idx, ADP, ADO, length, data);
            if (pcap_sendpacket(ec_handle, frame, Math.Max(ec_txbuflength, 60)) != 0)
                return -1;
        }
        int deadline = Environment.TickCount + timeout_ms;
        do
        {
            pcap_pkthdr* header;
            byte* pkt;
            int res = pcap_next_ex(ec_handle, &header, &pkt);
            if (res < 0)
                return -1;
            // A frame that went round the bus has the second bit of its source address set, and
            // is ours when it carries our datagram index.
            if (res > 0 && header->caplen >= 28 + length && pkt[12] == 0x88 && pkt[13] == 0xA4
                && (pkt[6] & 0x02) != 0 && pkt[17] == idx)
            {
                if (length > 0)
                    memcpy(data, pkt + 26, length);
                return pkt[26 + length] | (pkt[27 + length] << 8);
            }
        } while (Environment.TickCount - deadline < 0);
        return -1;
    }

    internal static unsafe int ec_FPWR(ushort ADP, ushort ADO, ushort length, void* data)
    {
        return ec_srconfirm(EC_CMD_FPWR, ADP, ADO, length, data, 100);
    }

    internal static unsafe int ec_FPRD(ushort ADP, ushort ADO, ushort length, void* data)
    {
        return ec_srconfirm(EC_CMD_FPRD, ADP, ADO, length, data, 100);
    }

    /// <summary>
    /// Returns 1 when the slave's write mailbox is empty, so another request can go in.
    /// </summary>
    internal static unsafe int ec_mbxempty(ushort slave)
    {
        byte status = 0;
        int wkc = ec_FPRD(slave, EC_REG_SM0STAT, 1, &status);
        return (wkc > 0 && (status & 0x08) == 0) ? 1 : 0;
    }

    /// <summary>
    /// Waits up to timeout ms for the slave's read mailbox to fill, then reads it into mbx.
    /// Returns the work counter of the read, 0 on a timeout, or -1 when the bus does not answer.
    /// </summary>
    internal static unsafe int ec_mbxreceive(ushort slave, MailboxBuffer* mbx, int timeout)
    {
        int deadline = Environment.TickCount + timeout;
        do
        {
            byte status = 0;
            int wkc = ec_FPRD(slave, EC_REG_SM1STAT, 1, &status);
            if (wkc < 0)
                return -1;
            if (wkc > 0 && (status & 0x08) != 0)
                return ec_FPRD(slave, EC_MBXIN_ADDRESS, 16, mbx);
            System.Threading.Thread.Sleep(1);
        } while (Environment.TickCount - deadline < 0);
        return 0;
    }
}
