// Stand-in for a drive's CANopen SDO server, shared by the stand-in CAN node (stubs/Ixxat.Vci4)
// and the stand-in serial drive (stubs/SerialDrive). Objects are held in memory: what is written
// is read back; an unknown object is aborted with 0x06020000.
using System;
using System.Collections.Generic;
using System.Text;

namespace StandIn
{
    public class SdoServer
    {
        public const string DeviceName = "Stand-in drive, its name long enough to be read in segments";

        private readonly Dictionary<int, byte[]> mObjects = new Dictionary<int, byte[]>();
        private byte[] mSegment;
        private int mSegIndex, mSegPos, mSegSize, mToggle;
        private bool mUpload;

        public SdoServer()
        {
            mObjects[Key(0x1000, 0)] = BitConverter.GetBytes(0x00020192);
            mObjects[Key(0x1008, 0)] = Encoding.ASCII.GetBytes(DeviceName);
            mObjects[Key(0x6040, 0)] = new byte[2];
            mObjects[Key(0x607A, 0)] = new byte[4];
            mObjects[Key(0x2000, 1)] = new byte[] { 5 };
            mObjects[Key(0x2300, 1)] = BitConverter.GetBytes(19200);
        }

        private static int Key(int index, int sub) { return (index << 8) | sub; }

        public byte[] Read(int index, int sub) { return mObjects[Key(index, sub)]; }

        private byte[] Abort(byte[] req, uint code)
        {
            mSegment = null;
            byte[] rep = { 0x80, req[1], req[2], req[3], 0, 0, 0, 0 };
            BitConverter.GetBytes(code).CopyTo(rep, 4);
            return rep;
        }

        /// <summary>One 8-byte SDO request in, one 8-byte reply out (null for a client's abort).</summary>
        public byte[] Process(byte[] req)
        {
            byte cmd = req[0];
            byte[] rep = new byte[8];
            int key = Key(req[1] | (req[2] << 8), req[3]);
            switch (cmd & 0xE0)
            {
                case 0x40: // initiate upload
                    if (!mObjects.TryGetValue(key, out byte[] value))
                        return Abort(req, 0x06020000);
                    Array.Copy(req, 1, rep, 1, 3);
                    if (value.Length <= 4)
                    {
                        rep[0] = (byte)(0x43 | ((4 - value.Length) << 2));
                        value.CopyTo(rep, 4);
                    }
                    else
                    {
                        rep[0] = 0x41;
                        BitConverter.GetBytes(value.Length).CopyTo(rep, 4);
                        mSegment = value; mUpload = true; mSegPos = 0; mToggle = 0;
                    }
                    return rep;
                case 0x60: // upload segment
                    if (mSegment == null || !mUpload)
                        return Abort(req, 0x05040001);
                    if ((cmd & 0x10) != mToggle)
                        return Abort(req, 0x05030000);
                    int n = Math.Min(7, mSegment.Length - mSegPos);
                    bool last = mSegPos + n == mSegment.Length;
                    rep[0] = (byte)(mToggle | ((7 - n) << 1) | (last ? 1 : 0));
                    Array.Copy(mSegment, mSegPos, rep, 1, n);
                    mSegPos += n; mToggle ^= 0x10;
                    if (last)
                        mSegment = null;
                    return rep;
                // Any existing object can be overwritten with a value of any length here,
                // including 0x1000 and 0x1008. A CiA 301 server refuses writes to those read-only
                // objects with abort 0x06010002 and aborts a length mismatch with 0x06070010.
                case 0x20: // initiate download
                    if (!mObjects.ContainsKey(key))
                        return Abort(req, 0x06020000);
                    if ((cmd & 0x02) != 0)
                    {
                        int size = (cmd & 0x01) != 0 ? 4 - ((cmd >> 2) & 3) : 4;
                        byte[] data = new byte[size];
                        Array.Copy(req, 4, data, 0, size);
                        mObjects[key] = data;
                    }
                    else
                    {
                        // Bytes 4 to 7 are taken as the size even when the size bit is clear,
                        // where CiA 301 leaves the size unindicated. Such a download therefore
                        // ends in abort 0x06070010 here unless those bytes hold the real length.
                        mSegSize = BitConverter.ToInt32(req, 4);
                        mSegment = new byte[0]; mSegIndex = key; mUpload = false; mSegPos = 0; mToggle = 0;
                    }
                    rep[0] = 0x60;
                    Array.Copy(req, 1, rep, 1, 3);
                    return rep;
                case 0x00: // download segment
                    if (mSegment == null || mUpload)
                        return Abort(req, 0x05040001);
                    if ((cmd & 0x10) != mToggle)
                        return Abort(req, 0x05030000);
                    int count = 7 - ((cmd >> 1) & 7);
                    Array.Resize(ref mSegment, mSegPos + count);
                    Array.Copy(req, 1, mSegment, mSegPos, count);
                    mSegPos += count;
                    rep[0] = (byte)(0x20 | mToggle);
                    mToggle ^= 0x10;
                    if ((cmd & 0x01) != 0)
                    {
                        if (mSegPos != mSegSize)
                            return Abort(req, 0x06070010);
                        mObjects[mSegIndex] = mSegment;
                        mSegment = null;
                    }
                    return rep;
                case 0x80: // the client aborts: no reply
                    mSegment = null;
                    return null;
                default:
                    return Abort(req, 0x05040001);
            }
        }
    }
}
