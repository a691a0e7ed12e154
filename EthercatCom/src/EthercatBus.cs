/*
 * Builds EtherCAT frames in raw memory and exchanges mailbox messages with slaves, using P/Invoke
 * bindings to the C runtime, WinPcap, Winsock and kernel32. ec_setupdatagram writes the first
 * datagram after a 14-byte Ethernet header and records the frame end in the shared static
 * ec_txbuflength. ec_adddatagram reads that value to chain more datagrams, so it must follow a
 * setup call on the same frame. ec_mbxsendreceive pairs ec_mbxsend with ec_mbxreceive, tries a
 * recovery sequence when the send returns -740, and checks that the reply header matches the
 * request. The remaining helpers wrap CRT string and time calls.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

internal partial class EthercatBus
{
    /// <summary>
    /// Suspends the calling thread for p0 milliseconds.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern void Sleep
    (
        [MarshalAs(UnmanagedType.U4)] uint p0
    );

    /// <summary>
    /// Returns processor time in CRT clock ticks, or -1 when unavailable.
    /// </summary>
    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern int clock();

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memset
    (
        void* dest,
        [MarshalAs(UnmanagedType.I4)] int c,
        [MarshalAs(UnmanagedType.U4)] uint count
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memcpy
    (
        void* dest,
        void* src,
        [MarshalAs(UnmanagedType.U4)] uint count
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int strcpy_s
    (
        sbyte* _Dst,
        [MarshalAs(UnmanagedType.U4)] uint _SizeInBytes,
        sbyte* _Src
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe void pcap_close
    (
        pcap* p
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int pcap_setnonblock
    (
        pcap* p0,
        [MarshalAs(UnmanagedType.I4)] int p1,
        sbyte* p2
    );

    /// <summary>
    /// Returns null on failure, with the error text written to p4.
    /// </summary>
    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe pcap* pcap_open_live
    (
        sbyte* source,
        [MarshalAs(UnmanagedType.I4)] int snaplen,
        [MarshalAs(UnmanagedType.I4)] int flags,
        [MarshalAs(UnmanagedType.I4)] int read_timeout,
        sbyte* p4
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int strcmp
    (
        sbyte* _Str1,
        sbyte* _Str2
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int pcap_sendpacket
    (
        pcap* p,
        byte* buf,
        [MarshalAs(UnmanagedType.I4)] int size
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte
    * pcap_geterr
    (
        pcap* p
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint strftime
    (
        sbyte* _Buf,
        [MarshalAs(UnmanagedType.U4)] uint _SizeInBytes,
        sbyte* p2,
        tm* p3
    );

    /// <summary>
    /// Returns 1 with header and data set, 0 on read timeout, and a negative value on error or end
    /// of capture; the returned buffers belong to the pcap handle and stay valid only until the
    /// next call.
    /// </summary>
    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int pcap_next_ex
    (
        pcap* p,
        pcap_pkthdr** pkt_header,
        byte** pkt_data
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe pcap* pcap_open
    (
        sbyte* source,
        [MarshalAs(UnmanagedType.I4)] int snaplen,
        [MarshalAs(UnmanagedType.I4)] int flags,
        [MarshalAs(UnmanagedType.I4)] int read_timeout,
        pcap_rmtauth* auth,
        sbyte* errbuf
    );

    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe void pcap_freealldevs
    (
        pcap_if* alldevs
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern void exit
    (
        [MarshalAs(UnmanagedType.I4)] int p0
    );

    /// <summary>
    /// On success alldevs points to a linked list that must be released with pcap_freealldevs; -1
    /// means failure, with text in errbuf.
    /// </summary>
    [DllImport("wpcap.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int pcap_findalldevs_ex
    (
        sbyte* source,
        pcap_rmtauth* auth,
        pcap_if** alldevs,
        sbyte* errbuf
    );

    /// <summary>
    /// Converts a 16-bit value from host to big-endian network byte order.
    /// </summary>
    [DllImport("ws2_32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern ushort htons
    (
        [MarshalAs(UnmanagedType.U2)] ushort p0
    );

    /// <summary>
    /// Returns 0 on success and an errno value on failure.
    /// </summary>
    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _localtime64_s
    (
        tm* tmDest,
        long* sourceTime
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint strlen
    (
        sbyte* _Str
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe int memcmp
    (
        void* _Buf1,
        void* _Buf2,
        [MarshalAs(UnmanagedType.U4)] uint _Size
    );

    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [MethodImpl(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurity]
    public static extern unsafe _iobuf
    * __iob_func();

    /// <summary>
    /// Writes a single datagram into frame, leaving the 14 Ethernet bytes before it untouched, and
    /// always returns 0.
    /// </summary>
    internal static unsafe int ec_setupdatagram(void* frame, byte com, byte idx, ushort ADP, ushort ADO, ushort length, void* data)
    {
        byte* frameBytes = (byte*)frame;
        // Data is copied to offset 26, so this header occupies the 12 bytes from 14 to 25.
        ec_comt* datagram = (ec_comt*)(frameBytes + 14);
        // Equals 4096 plus 12 + length; the 12 + length part matches the byte count from offset 16
        // to the new frame end.
        datagram->elength = (ushort)(length + 4108);
        datagram->command = com;
        datagram->index = idx;
        datagram->ADP = ADP;
        datagram->ADO = ADO;
        datagram->dlength = length;
        // With length 0 nothing is copied, so data is not read.
        if (length > 0)
        {
            memcpy(frameBytes + 26, data, length);
        }
        // Two zero bytes follow the data and are included in ec_txbuflength.
        frameBytes[length + 26] = 0;
        frameBytes[length + 27] = 0;
        // Example with length 4: data at 26–29, zeros at 30–31, ec_txbuflength becomes 32.
        ec_txbuflength = length + 28;
        return 0;
    }

    /// <summary>
    /// Appends a datagram at the current frame end given by ec_txbuflength and returns where its
    /// data starts.
    /// </summary>
    internal static unsafe int ec_adddatagram(void* frame, byte com, byte idx, [MarshalAs(UnmanagedType.U1)] bool more, ushort ADP, ushort ADO, ushort length, void* data)
    {
        byte* frameBytes = (byte*)frame;
        ushort previousLength = (ushort)ec_txbuflength;
        ec_comt* datagram = (ec_comt*)(frameBytes + 14);
        // Keeps the first header's 12 + length part equal to the byte count from offset 16 to the
        // new frame end.
        datagram->elength = (ushort)(datagram->elength + 12 + length);
        // Sets bit 15 of the first datagram's dlength on every append; more controls the same bit
        // on the new datagram.
        datagram->dlength = (ushort)(datagram->dlength | 32768);
        // The header is placed two bytes early so its elength field overlaps the previous
        // datagram's trailing zero bytes and is never written; command then starts at
        // previousLength and data at previousLength + 10.
        datagram = (ec_comt*)(frameBytes + (previousLength - 2));
        datagram->command = com;
        datagram->index = idx;
        datagram->ADP = ADP;
        datagram->ADO = ADO;
        if (more)
        {
            datagram->dlength = (ushort)(length | 32768);
        }
        else
        {
            datagram->dlength = length;
        }

        if (length > 0)
        {
            memcpy(frameBytes + (previousLength + 12 - 2), data, length);
        }
        // The new datagram also ends with two zero bytes.
        frameBytes[previousLength + 12 - 2 + length] = 0;
        frameBytes[previousLength + 12 - 2 + length + 1] = 0;
        // Example: after setup with length 4 (ec_txbuflength 32), adding length 2 puts command at
        // 32, data at 42–43 and zeros at 44–45. It sets ec_txbuflength to 46, raises elength from
        // 4112 to 4126, and returns 28.
        ec_txbuflength = previousLength + 12 - 2 + 2 + length;
        // The offset is counted from frame + 14, the first datagram header, not from the frame
        // start.
        int dataOffset = previousLength + 12 - 2 - 14;
        return dataOffset;
    }

    /// <summary>
    /// Clears the first 22 bytes, more than the 16 that ec_mbxsend writes.
    /// </summary>
    internal static unsafe void ec_clearmbx(MailboxBuffer* Mbx)
    {
        memset(Mbx, 0, 22u);
    }

    /// <summary>
    /// Writes 16 bytes from mbx to slave address 5120 through ec_FPWR and returns its result,
    /// mapping a negative result to -740.
    /// </summary>
    internal static unsafe int ec_mbxsend(ushort slave, MailboxBuffer* mbx)
    {
        int wkc = 0;
        ushort mbxLength;
        ushort mbxAddress;
        int mbxEmpty = 0;
        mbxLength = 16;
        if (mbxLength > 0)
        {
            mbxAddress = 5120;
            wkc = ec_FPWR(slave, mbxAddress, mbxLength, mbx);
            // On a zero result ec_mbxempty is checked, and a positive answer repeats the write
            // once.
            if (wkc == 0)
            {
                mbxEmpty = ec_mbxempty(slave);
                if (mbxEmpty > 0)
                {
                    wkc = ec_FPWR(slave, mbxAddress, mbxLength, mbx);
                }
            }
            // ec_mbxsendreceive looks for -740 to choose its recovery path.
            if (wkc < 0)
            {
                return -740;
            }
        }
        return wkc;
    }

    internal static unsafe int ec_mbxsendreceive(ushort slave, MailboxBuffer* pMbxOut, MailboxBuffer* pMbxIn, int timeout)
    {
        int result = ec_mbxsend(slave, pMbxOut);
        // A send result of 0 skips receiving, and 0 is returned.
        if (result > 0)
        {
            ec_clearmbx(pMbxIn);
            result = ec_mbxreceive(slave, pMbxIn, timeout);
        }
        else if (result == -740)
        {
            // On -740 a pending reply is read first; the request is resent and received again only
            // when that read returns less than 1.
            ec_clearmbx(pMbxIn);
            result = ec_mbxreceive(slave, pMbxIn, timeout);
            if (result < 1)
            {
                result = ec_mbxsend(slave, pMbxOut);
                if (result > 0)
                {
                    ec_clearmbx(pMbxIn);
                    result = ec_mbxreceive(slave, pMbxIn, timeout);
                }
            }
        }
        if (result > 0)
        {
            ec_mbxheadert* inHeader = (ec_mbxheadert*)pMbxIn;
            ec_mbxheadert* outHeader = (ec_mbxheadert*)pMbxOut;
            // The reply must match the request's length and the low four bits of mbxtype, so 0x13
            // and 0x23 match but 0x13 and 0x14 do not; a mismatch returns -263.
            if (outHeader->length != inHeader->length || (outHeader->mbxtype & 15) != (inHeader->mbxtype & 15))
            {
                return -263;
            }
        }
        return result;
    }

    internal static unsafe string char2string(sbyte* @in)
    {
        // Reads bytes up to the first zero byte, so @in must be null-terminated.
        return new string(@in);
    }

    internal static unsafe int GetLocalTimeSafe(tm* _Tm, long* _Time)
    {
        // Fills _Tm with the local time for *_Time and returns 0 on success or an error code.
        return _localtime64_s(_Tm, _Time);
    }

    internal static unsafe int CopyStringSafe(StringBuffer* _Dest, sbyte* _Source)
    {
        // Copies at most 255 bytes including the terminator, so _Dest must provide that much
        // space; returns 0 on success and nonzero when _Source does not fit.
        return strcpy_s((sbyte*)_Dest, 255u, _Source);
    }
}
