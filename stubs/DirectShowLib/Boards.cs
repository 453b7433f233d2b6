// Stand-in for the two Sensoray boards' settings. The 2253 keeps its parameters, bitrate, clock,
// OSD text and overlay bitmaps as the driver's private configuration interface sets them: its
// capture filters are handed out behind a transparent proxy that answers that interface by method
// name, since its declaration is private to RenvoLor. The 2263 keeps the 10-byte controls of its
// USB video class extension unit, reached through a kernel-streaming node, and an input selector.
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;

namespace DirectShowLib
{
    public partial class Sensoray2253Board : StandInBoard
    {
        internal const int FirmwareVersion = 0, InputVideoStandard = 5, SystemReboot = 65, InputHVLock = 90;
        private readonly Dictionary<int, int> m_params = new Dictionary<int, int>();
        private readonly Dictionary<int, object> m_overlays = new Dictionary<int, object>();

        internal Sensoray2253Board(int serial) : base(serial)
        {
            m_params[FirmwareVersion] = 0x0137;
            m_params[InputVideoStandard] = 2;
        }

        /// <summary>Video input locked (a camera is connected to the board).</summary>
        public bool SignalLocked { get; set; } = true;

        public int Bitrate { get; private set; } = 4000000;

        /// <summary>Seconds since 1970 that the clock was last set to.</summary>
        public ulong ClockSeconds { get; private set; }

        /// <summary>The OSD text line last set.</summary>
        public string OsdText { get; private set; }

        /// <summary>The transport stream audio mode (0 none, 1 PCM, 2 AAC).</summary>
        internal int TsAudioMode { get; private set; }

        public int OverlayCount { get { lock (m_overlays) return m_overlays.Count; } }

        internal int GetParam(int param)
        {
            if (param == InputHVLock)
                return SignalLocked ? 1 : 0;
            lock (m_params)
                return m_params.TryGetValue(param, out int v) ? v : 0;
        }

        internal void SetParam(int param, int value)
        {
            if (param == SystemReboot && value != 0)
            {
                Reboot();
                return;
            }
            if (param == FirmwareVersion || param == InputHVLock)
                return;
            lock (m_params)
                m_params[param] = value;
        }

        /// <summary>AAC or PCM audio packets on PID 4114 beside each video frame, when the TS audio is on.</summary>
        internal override byte[] TsExtra(ref int continuity)
        {
            return TsAudioMode == 0 ? new byte[0] : TransportStream.Packetize(new byte[] { (byte)TsAudioMode }, 4114, ref continuity);
        }

        internal static object Configurable(StandInCaptureFilter filter)
        {
            return new ConfigProxy(filter).GetTransparentProxy();
        }

        /// <summary>The filter behind a configurable 2253 filter's proxy.</summary>
        internal static StandInFilter Unwrap(object o)
        {
            if (o != null && RemotingServices.IsTransparentProxy(o) && RemotingServices.GetRealProxy(o) is ConfigProxy proxy)
                return proxy.Filter;
            return o as StandInFilter;
        }

        /// <summary>
        /// Hands calls of the filter's own interfaces to the filter, and answers the 2253's private
        /// configuration interface (SetParam, GetParam, SetBitrate, ...) by method name.
        /// </summary>
        private sealed class ConfigProxy : RealProxy, IRemotingTypeInfo
        {
            private readonly StandInCaptureFilter m_filter;

            internal ConfigProxy(StandInCaptureFilter filter) : base(typeof(IBaseFilter)) { m_filter = filter; }

            internal StandInCaptureFilter Filter => m_filter;

            public string TypeName { get; set; } = typeof(StandInCaptureFilter).FullName;

            public bool CanCastTo(Type fromType, object o)
            {
                return fromType.IsInstanceOfType(m_filter) || (fromType.IsInterface && fromType.Name == "IS2253Cfg");
            }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                if (call.MethodBase.DeclaringType.IsAssignableFrom(typeof(StandInCaptureFilter)))
                    return RemotingServices.ExecuteMessage(m_filter, call);
                object[] args = call.Args;
                int hr = Configure(call.MethodName, args);
                return new ReturnMessage(hr, args, args.Length, call.LogicalCallContext, call);
            }

            private int Configure(string method, object[] args)
            {
                var board = (Sensoray2253Board)m_filter.Board;
                switch (method)
                {
                    case "SetParam":
                        board.SetParam((int)args[0], (int)args[1]);
                        return 0;
                    case "GetParam":
                        args[1] = board.GetParam((int)args[0]);
                        return 0;
                    case "SetBitrate":
                        board.Bitrate = (int)args[0];
                        return 0;
                    case "GetBitrate":
                        args[0] = board.Bitrate;
                        return 0;
                    case "SetClock":
                        board.ClockSeconds = (ulong)Field(args[0], "sec");
                        return 0;
                    case "SetOsd":
                        board.OsdText = (string)Field(args[0], "line");
                        return 0;
                    case "GetSerialNumber":
                        byte[] digits = Encoding.Unicode.GetBytes(board.Serial.ToString());
                        var serial = (byte[])args[0];
                        Array.Clear(serial, 0, serial.Length);
                        Array.Copy(digits, serial, Math.Min(digits.Length, serial.Length));
                        return 0;
                    case "SetOverlayImage":
                        int id = Convert.ToInt32(Field(args[0], "id"));
                        lock (board.m_overlays)
                            board.m_overlays[id] = args[1];
                        return 0;
                    case "SetTsAudio":
                        board.TsAudioMode = Convert.ToInt32(args[1]);
                        return 0;
                }
                return 0;
            }

            private static object Field(object structure, string name)
            {
                return structure.GetType().GetField(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).GetValue(structure);
            }
        }
    }

    public partial class Sensoray2263Board : StandInBoard
    {
        internal static readonly Guid DeviceSpecific = new Guid("941C7AC0-C559-11D0-8A2B-00A0C9255AC1");
        internal static readonly Guid VideoSelector = new Guid("DFF229E4-F70F-11D0-B917-00A0C9223196");
        internal static readonly Guid ExtensionUnit = new Guid("19A97B43-727D-6321-8257-378419267648");
        internal const int ControlSize = 10;
        internal const int XuFirmwareVersion = 4, XuSerialNumber = 5, XuViddecFramerate = 10, XuVideoLock = 15;

        /// <summary>The extension unit control that takes commands (reboot, firmware upload, ...).</summary>
        public const int XuCommand = 25;
        internal const int CommandReboot = 4;
        private readonly Dictionary<int, byte[]> m_controls = new Dictionary<int, byte[]>();
        private int m_input;

        internal Sensoray2263Board(int firmware, int serial) : base(serial)
        {
            Control(XuFirmwareVersion)[0] = (byte)firmware;
            Control(XuFirmwareVersion)[1] = (byte)(firmware >> 8);
            BitConverter.GetBytes(serial).CopyTo(Control(XuSerialNumber), 0);
            BitConverter.GetBytes(25).CopyTo(Control(XuViddecFramerate), 0);
            BitConverter.GetBytes((short)720).CopyTo(Control(XuViddecFramerate), 4);
            BitConverter.GetBytes((short)576).CopyTo(Control(XuViddecFramerate), 6);
            Control(XuViddecFramerate)[8] = 0x80;
            Control(XuVideoLock)[0] = 1;
        }

        /// <summary>Number of video inputs of the selector.</summary>
        public int Inputs { get; } = 2;

        private byte[] Control(int id)
        {
            if (!m_controls.TryGetValue(id, out byte[] value))
                m_controls[id] = value = new byte[ControlSize];
            return value;
        }

        /// <summary>A copy of an extension unit control's bytes.</summary>
        public byte[] GetControl(int id)
        {
            lock (m_controls)
                return (byte[])Control(id).Clone();
        }

        internal void SetControl(int id, byte[] data)
        {
            lock (m_controls)
            {
                byte[] value = Control(id);
                Array.Copy(data, value, Math.Min(data.Length, value.Length));
                if (id == XuViddecFramerate)
                    // the decoder reports the input standard it was switched to in the lock control
                    Control(XuVideoLock)[0] = (byte)((Control(XuVideoLock)[0] & ~6) | (value[9] & 6));
            }
            if (id == XuCommand && data.Length > 0 && data[0] == CommandReboot)
                Reboot();
        }

        internal override Guid[] Nodes() { return new[] { VideoSelector, DeviceSpecific }; }

        internal override object CreateNode(int node, Guid iid)
        {
            Guid[] nodes = Nodes();
            if (node < 0 || node >= nodes.Length)
                return null;
            if (nodes[node] == DeviceSpecific && iid == typeof(IKsControl).GUID)
                return new ExtensionUnitNode(this);
            if (nodes[node] == VideoSelector && iid == typeof(ISelector).GUID)
                return new SelectorNode(this);
            return null;
        }

        private sealed class ExtensionUnitNode : IKsControl
        {
            private readonly Sensoray2263Board m_board;

            internal ExtensionUnitNode(Sensoray2263Board board) { m_board = board; }

            public int KsProperty(ref KspNode Property, int PropertyLength, IntPtr PropertyData, int DataLength, ref int BytesReturned)
            {
                if (Property.Property.Set != ExtensionUnit)
                    return unchecked((int)0x80070490);
                bool get = (Property.Property.Flags & 1) != 0, set = (Property.Property.Flags & 2) != 0;
                if (get)
                {
                    BytesReturned = ControlSize;
                    if (PropertyData == IntPtr.Zero || DataLength < ControlSize)
                        return unchecked((int)0x800700EA);
                    Marshal.Copy(m_board.GetControl(Property.Property.Id), 0, PropertyData, ControlSize);
                    return Hr.Ok;
                }
                if (set)
                {
                    if (PropertyData == IntPtr.Zero)
                        return Hr.Pointer;
                    var data = new byte[Math.Min(DataLength, ControlSize)];
                    Marshal.Copy(PropertyData, data, 0, data.Length);
                    m_board.SetControl(Property.Property.Id, data);
                    BytesReturned = data.Length;
                    return Hr.Ok;
                }
                return Hr.InvalidArg;
            }
        }

        private sealed class SelectorNode : ISelector
        {
            private readonly Sensoray2263Board m_board;

            internal SelectorNode(Sensoray2263Board board) { m_board = board; }

            public int get_NumSources(out int pdwNumSources)
            {
                pdwNumSources = m_board.Inputs;
                return Hr.Ok;
            }

            public int get_SourceNodeId(out int pdwPinId)
            {
                pdwPinId = m_board.m_input;
                return Hr.Ok;
            }

            public int put_SourceNodeId(int dwPinId)
            {
                if (dwPinId < 0 || dwPinId >= m_board.Inputs)
                    return Hr.InvalidArg;
                m_board.m_input = dwPinId;
                return Hr.Ok;
            }
        }
    }
}
