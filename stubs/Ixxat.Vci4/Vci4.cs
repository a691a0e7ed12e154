// Stand-in for the IXXAT VCI4 .NET API (Ixxat.Vci4.dll and its driver), with only the members that
// the service's CANopenIxxatManagement calls. It offers one card, whose CAN bus carries one
// simulated CANopen node (node ID 1, StandIn.SdoServer): SDO requests sent on 0x600 + node are
// answered on 0x580 + node once the line is started.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using Ixxat.Vci4.Bal;
using Ixxat.Vci4.Bal.Can;

namespace Ixxat.Vci4
{
    public interface IVciId { long AsInt64(); }
    public interface IVciDevice : IDisposable
    {
        IVciId VciObjectId { get; }
        string Description { get; }
        IBalObject OpenBusAccessLayer();
    }
    public interface IVciDeviceList : IEnumerable, IDisposable { }
    public interface IVciDeviceManager { IVciDeviceList GetDeviceList(); }
    public interface IMessageFactory { object CreateMsg(Type type); }
    public interface IVciServer
    {
        IVciDeviceManager DeviceManager { get; }
        IMessageFactory MsgFactory { get; }
    }

    public static class VciServer
    {
        private static readonly StandInServer mServer = new StandInServer();
        public static IVciServer Instance() { return mServer; }
    }

    internal class StandInServer : IVciServer, IVciDeviceManager, IMessageFactory
    {
        public IVciDeviceManager DeviceManager { get { return this; } }
        public IMessageFactory MsgFactory { get { return this; } }
        public IVciDeviceList GetDeviceList() { return new DeviceList(); }
        /// <summary>
        /// The type argument is ignored and a CAN message is always returned, whereas the VCI
        /// factory creates an object of the requested interface type.
        /// </summary>
        public object CreateMsg(Type type) { return new CanMessage(); }
    }

    internal class DeviceList : List<IVciDevice>, IVciDeviceList
    {
        public DeviceList() { Add(Card.Instance); }
        public void Dispose() { }
    }

    /// <summary>The one card, its bus and the node on it.</summary>
    internal class Card : IVciDevice, IVciId, IBalObject
    {
        public static readonly Card Instance = new Card();
        public const int NodeId = 1;
        public readonly StandIn.SdoServer Node = new StandIn.SdoServer();
        public bool LineStarted;
        public readonly List<Channel> Channels = new List<Channel>();

        public IVciId VciObjectId { get { return this; } }
        public long AsInt64() { return 0x4E1D0001; }
        public string Description { get { return "USB-to-CAN stand-in"; } }
        public IBalObject OpenBusAccessLayer() { return this; }
        public object OpenSocket(byte portNo, Type socketType)
        {
            if (portNo != 0)
                throw new ArgumentOutOfRangeException(nameof(portNo));
            if (socketType == typeof(ICanControl))
                return new Control(this);
            if (socketType == typeof(ICanChannel))
                return new Channel(this);
            throw new NotSupportedException(socketType.Name);
        }
        public void Dispose() { }

        /// <summary>A frame put on the bus reaches every active channel; the node answers SDO requests.</summary>
        public void Transmit(CanMessage message)
        {
            if (!LineStarted)
                return;
            lock (Channels)
            {
                foreach (Channel channel in Channels)
                    channel.Receive(message);
            }
            if (message.Identifier == 0x600 + NodeId && message.DataLength == 8)
            {
                // The node's reply goes through Transmit again and lands in every channel's FIFO
                // before SendMessage returns. On a real bus, replies arrive later and
                // asynchronously from the hardware.
                byte[] reply = Node.Process(message.Data);
                if (reply != null)
                    Transmit(new CanMessage { Identifier = 0x580 + NodeId, DataLength = 8, Data = reply });
            }
        }
    }
}

namespace Ixxat.Vci4.Bal
{
    public interface IBalObject : IDisposable { object OpenSocket(byte portNo, Type socketType); }
}

namespace Ixxat.Vci4.Bal.Can
{
    [Flags]
    public enum CanOperatingModes { Undefined = 0, Standard = 1, Extended = 2, ErrFrame = 4, ListOnly = 8, LowSpeed = 16 }
    public enum CanMsgFrameType { Data = 0, Info = 1, Error = 2, Status = 3, Wakeup = 4, TimeOverrun = 5, TimeReset = 6 }

    public struct CanBitrate
    {
        public readonly int KBit;
        private CanBitrate(int kbit) { KBit = kbit; }
        public static readonly CanBitrate Cia10KBit = new CanBitrate(10);
        public static readonly CanBitrate Cia20KBit = new CanBitrate(20);
        public static readonly CanBitrate Cia50KBit = new CanBitrate(50);
        public static readonly CanBitrate Cia125KBit = new CanBitrate(125);
        public static readonly CanBitrate Cia250KBit = new CanBitrate(250);
        public static readonly CanBitrate Cia500KBit = new CanBitrate(500);
        public static readonly CanBitrate Cia800KBit = new CanBitrate(800);
        public static readonly CanBitrate Cia1000KBit = new CanBitrate(1000);
    }

    public interface ICanMessage
    {
        uint Identifier { get; set; }
        CanMsgFrameType FrameType { get; set; }
        byte DataLength { get; set; }
        byte this[int index] { get; set; }
    }

    public interface ICanControl : IDisposable
    {
        void InitLine(CanOperatingModes operatingMode, CanBitrate bitrate);
        void StartLine();
        void StopLine();
    }

    public interface ICanMessageReader : IDisposable
    {
        ushort Threshold { get; set; }
        void AssignEvent(AutoResetEvent autoResetEvent);
        bool ReadMessage(out ICanMessage message);
    }

    public interface ICanMessageWriter : IDisposable { bool SendMessage(ICanMessage message); }

    public interface ICanChannel : IDisposable
    {
        void Initialize(ushort receiveFifoSize, ushort transmitFifoSize, bool exclusive);
        void Activate();
        void Deactivate();
        ICanMessageReader GetMessageReader();
        ICanMessageWriter GetMessageWriter();
    }

    internal class CanMessage : ICanMessage
    {
        public byte[] Data = new byte[8];
        public uint Identifier { get; set; }
        public CanMsgFrameType FrameType { get; set; }
        public byte DataLength { get; set; }
        public byte this[int index] { get { return Data[index]; } set { Data[index] = value; } }
    }

    internal class Control : ICanControl
    {
        private readonly Card mCard;
        private bool mInitialized;
        public Control(Card card) { mCard = card; }
        /// <summary>
        /// operatingMode is ignored, so a line set to ListOnly still transmits here, unlike a VCI
        /// controller in listen-only mode.
        /// </summary>
        public void InitLine(CanOperatingModes operatingMode, CanBitrate bitrate)
        {
            if (bitrate.KBit == 0)
                throw new ArgumentException("no bitrate");
            mInitialized = true;
        }
        public void StartLine()
        {
            if (!mInitialized)
                throw new InvalidOperationException("line not initialized");
            mCard.LineStarted = true;
        }
        public void StopLine() { mCard.LineStarted = false; }
        public void Dispose() { StopLine(); }
    }

    internal class Channel : ICanChannel, ICanMessageReader, ICanMessageWriter
    {
        private readonly Card mCard;
        private readonly Queue<ICanMessage> mFifo = new Queue<ICanMessage>();
        private AutoResetEvent mEvent;
        private int mFifoSize;
        public Channel(Card card) { mCard = card; }
        public ushort Threshold { get; set; }
        /// <summary>
        /// transmitFifoSize and exclusive are ignored; only the receive FIFO size is kept, whereas
        /// the VCI sets up both FIFOs and honours exclusive access.
        /// </summary>
        public void Initialize(ushort receiveFifoSize, ushort transmitFifoSize, bool exclusive) { mFifoSize = receiveFifoSize; }
        public void Activate() { lock (mCard.Channels) mCard.Channels.Add(this); }
        public void Deactivate() { lock (mCard.Channels) mCard.Channels.Remove(this); }
        public ICanMessageReader GetMessageReader() { return this; }
        public ICanMessageWriter GetMessageWriter() { return this; }
        public void AssignEvent(AutoResetEvent autoResetEvent) { mEvent = autoResetEvent; }
        public bool ReadMessage(out ICanMessage message)
        {
            lock (mFifo)
            {
                message = mFifo.Count > 0 ? mFifo.Dequeue() : null;
                return message != null;
            }
        }
        public bool SendMessage(ICanMessage message)
        {
            CanMessage copy = new CanMessage { Identifier = message.Identifier, FrameType = message.FrameType, DataLength = message.DataLength };
            for (int i = 0; i < 8; i++)
                copy[i] = message[i];
            mCard.Transmit(copy);
            return mCard.LineStarted;
        }
        internal void Receive(CanMessage message)
        {
            lock (mFifo)
            {
                if (mFifo.Count >= mFifoSize)
                    return;
                mFifo.Enqueue(message);
            }
            if (mEvent != null && mFifo.Count >= Threshold)
                mEvent.Set();
        }
        public void Dispose() { Deactivate(); }
    }
}
