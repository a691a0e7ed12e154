// Stand-in for a drive on a serial cable. It opens one end of a pty pair (the other end is the
// service's COM<n>) and answers the service's 12-byte frames: start mark, message type, node id,
// 8 bytes of CANopen SDO, XOR checksum of bytes 1 to 10. A request with a bad checksum is answered
// with an error frame (start mark, type, node id, type XOR node); the service's error frame, when
// its check byte is right, makes it send its last reply again. SDOs go to StandIn.SdoServer
// (object 0x2300 sub 1 holds the baud rate).
// Usage: mono SerialDrive.exe PTY [--corrupt N[,N...]]   (the Nth replies go out with a bad checksum)
using System;
using System.IO;
using StandIn;

class SerialDrive
{
    const byte MasterStart = 0x4D, DriveStart = 0x53, SdoType = 0x86, ErrorType = 0x0E;

    static byte Checksum(byte[] frame)
    {
        byte check = 0;
        for (int i = 1; i <= 10; i++)
            check ^= frame[i];
        return check;
    }

    static void Send(Stream port, byte[] frame)
    {
        port.Write(frame, 0, frame.Length);
        port.Flush();
    }

    static int Main(string[] args)
    {
        string[] corrupt = args.Length > 2 && args[1] == "--corrupt" ? args[2].Split(',') : new string[0];
        SdoServer server = new SdoServer();
        byte[] last = null;
        int replies = 0;
        using (FileStream port = new FileStream(args[0], FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1))
        {
            Console.WriteLine("ready");
            for (;;)
            {
                int b = port.ReadByte();
                if (b < 0)
                    return 0;
                if (b != MasterStart)
                    continue;
                int type = port.ReadByte();
                if (type == ErrorType)
                {
                    int node = port.ReadByte();
                    if (port.ReadByte() != (ErrorType ^ node))
                        continue;
                    Console.WriteLine("error frame");
                    if (last != null)
                        Send(port, last);
                    continue;
                }
                if (type != SdoType)
                    continue;
                byte[] request = new byte[12];
                request[0] = MasterStart;
                request[1] = SdoType;
                for (int i = 2; i < 12; i++)
                    request[i] = (byte)port.ReadByte();
                if (Checksum(request) != request[11])
                {
                    Send(port, new byte[] { DriveStart, ErrorType, request[2], (byte)(ErrorType ^ request[2]) });
                    continue;
                }
                byte[] sdo = new byte[8];
                Array.Copy(request, 3, sdo, 0, 8);
                byte[] reply = server.Process(sdo);
                if (reply == null)
                    continue;
                last = new byte[12];
                last[0] = DriveStart;
                last[1] = SdoType;
                last[2] = request[2];
                reply.CopyTo(last, 3);
                last[11] = Checksum(last);
                if (Array.IndexOf(corrupt, (++replies).ToString()) >= 0)
                {
                    byte[] bad = (byte[])last.Clone();
                    bad[11] ^= 0xFF;
                    Send(port, bad);
                }
                else
                {
                    Send(port, last);
                }
            }
        }
    }
}
