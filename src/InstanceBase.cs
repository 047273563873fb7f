/*
 * Wraps one communications link (a serial port, a TCP server or a TCP client) behind a single set
 * of events and send, receive and status methods, all driven by the InstanceSetting handed to
 * Init. The Open methods create the transport objects. Private properties attach and detach
 * handlers whenever a transport is assigned, and those handlers copy each transport's event data
 * into this class's ConnectEventArgs or DataEventArgs before raising OnConnect, OnDisconnect,
 * OnDataRecieved or OnStatus. SendData, GetReply, Available and both connection checks pick a
 * transport by the setting's comms type, so Init must run before any of them. Disconnect and
 * CloseInstance tear every transport down and detach its handlers.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;
using System.Net;
using System.Net.Sockets;
using System.IO.Ports;

namespace LanleRen {
    public class InstanceBase {
        /// <summary>
        /// Marker byte values. STX, ETX and EOT are the ones handed to the serial port, the TCP
        /// server and the TCP client when reading, serving and fetching packets.
        /// </summary>
        public const int SOH = 0x01;
        public const int STX = 0x02;
        public const int ETX = 0x03;
        public const int EOT = 0x04;
        public const int ENQ = 0x05;
        public const int ACK = 0x06;
        public const int CR = 0x0D;
        public const int DC1 = 0x11;
        public const int NAK = 0x15;
        public const int FS = 0x7C;
        public bool IsRunning { get; set; }
        /// <summary>
        /// When true, SendData reports success without sending, GetReply refuses with an error, and
        /// ConnectedWithPoll reports connected. Connected and Available ignore this flag and still
        /// look at the real transports.
        /// </summary>
        public bool IsDemo { get; set; }
        public int TestRoom {get;set;}

        //--------------------------------------------------------------------
        public class ConnectEventArgs : EventArgs {

            //---------
            public long m_lPortNo { get; set; }

            //---------
            public enum eCommsType {
                /// <summary>
                /// This enum is separate from Settings.eCommsType. eNone is the default value, so
                /// any handler that leaves m_eCommsType unset reports eNone. That covers every
                /// disconnect and the TCP client's connect; only the serial open, the server start
                /// and the server's connect set a type.
                /// </summary>
                eNone,
                eSerial,
                eTCPIP
            }

            //---------
            public eCommsType m_eCommsType { get; set; }

            //---------
            private string m_szAddress = string.Empty;
            /// <summary>
            /// Reads as an empty string, never null, even after null is assigned. Only the TCP
            /// server's connect and disconnect relays fill it, with the client's IP taken from the
            /// server event.
            /// </summary>
            public string IPAddress {
                get { return m_szAddress == null ? string.Empty : m_szAddress; }
                set { m_szAddress = value; }
            }

            //---------
            public bool m_bWasConnected { get; set; }

            //---------
            public long m_lThreadID { get; set; }
        }

        //--------------------------------------------------------------------
        public delegate void OnDisconnectEventHandler(Object sender, ConnectEventArgs e);
        /// <summary>
        /// Raised by the serial, TCP server and TCP client disconnect relays. SendData also raises
        /// it directly when a TCP send fails and the client is then found disconnected.
        /// </summary>
        public event OnDisconnectEventHandler OnDisconnect;
        public delegate void OnConnectEventHandler(Object sender, ConnectEventArgs e);
        /// <summary>
        /// Relays the TCP server's and the TCP client's connect events. Opening a serial port
        /// raises OnServerStart instead.
        /// </summary>
        public event OnConnectEventHandler OnConnect;

        //--------------------------------------------------------------------
        public class DataEventArgs : EventArgs {
            //---------
            public byte[] m_arrBytes { get; set; }
            /// <summary>
            /// Set by SendData, GetReply and DemoGetReply to mirror their result. Packet relays
            /// leave it false.
            /// </summary>
            private bool m_bError;
            public bool IsError {
                get { return m_bError; }
                set { m_bError = value; }
            }
            private long m_lThreadID;
            public long ThreadID {
                get { return m_lThreadID; }
                set { m_lThreadID = value; }
            }
            /// <summary>
            /// Used in two directions. For outgoing data and fetched replies it carries the text,
            /// and for a received packet a subscriber may set it to the reply that the packet relay
            /// hands back to the transport.
            /// </summary>
            private string m_szReplyData = string.Empty;
            public string ReplyData {
                get { return m_szReplyData == null ? string.Empty : m_szReplyData; }
                set { m_szReplyData = value; }
            }
            private string m_szMessage = string.Empty;
            public string Message {
                get { return m_szMessage == null ? string.Empty : m_szMessage; }
                set { m_szMessage = value; }
            }

            //---------
            public string DataString {
                // Decodes m_arrBytes as UTF-8, and a null or zero-length array gives an empty
                // string. SendData, GetReply and DemoGetReply never set the bytes and put their
                // text in ReplyData, so DataString is empty for those events.
                get { return m_arrBytes != null ? ((m_arrBytes.Length > 0) ? System.Text.Encoding.UTF8.GetString(m_arrBytes, 0, m_arrBytes.Length) : string.Empty) : string.Empty; }
            }
        }

        //--------------------------------------------------------------------
        public class Result {
            /// <summary>
            /// m_bError false with an empty message means success. On failure the open methods put
            /// a message naming the port number, or the address and port, into m_szError.
            /// </summary>
            public bool m_bError { get; set; }
            public string m_szError { get; set; } = string.Empty;
        }

        //--------------------------------------------------------------------
        public class SendResult {
            public bool m_bError { get; set; }
            public string m_szError { get; set; } = string.Empty;
        }

        //--------------------------------------------------------------------
        public class ReplyResult {
            public bool m_bError { get; set; }
            public bool m_bSendDataError { get; set; }

            private string m_szError = string.Empty;
            public string ErrorString {
                get { return m_szError == null ? string.Empty : m_szError; }
                set { m_szError = value; }
            }
            private string m_szData = string.Empty;
            public string DataString {
                get { return m_szData == null ? string.Empty : m_szData; }
                set { m_szData = value; }
            }
        }

        //--------------------------------------------------------------------
        public delegate void OnDataRecievedEventHandler(Object sender, DataEventArgs e);
        /// <summary>
        /// Raised for each packet relayed from the serial port or TCP server, and once per non-demo
        /// GetReply or per DemoGetReply call with its outcome. Subscribers must check IsError,
        /// because failed fetches arrive on this same event.
        /// </summary>
        public event OnDataRecievedEventHandler OnDataRecieved;

        //--------------------------------------------------------------------
        public delegate void OnDataSendEventHandler(Object sender, DataEventArgs e);
        /// <summary>
        /// Raised once at the end of every SendData call, whether it succeeded, failed or ran in
        /// demo mode.
        /// </summary>
        public event OnDataSendEventHandler OnDataSend;

        //--------------------------------------------------------------------
        public delegate void OnServerStartEventHandler(Object sender, ConnectEventArgs e);
        /// <summary>
        /// Raised after a serial port opens or the TCP server starts. It carries the port number,
        /// the comms type and the ID of the thread that did the opening.
        /// </summary>
        public event OnServerStartEventHandler OnServerStart;

        //--------------------------------------------------------------------
        private string m_szAppPath = string.Empty;
        /// <summary>
        /// Filled only by Init. OpenSerialPort passes it to the serial port's constructor and
        /// OpenTCPServer passes it to StartServer.
        /// </summary>
        public string AppPath {
            get { return m_szAppPath == null ? string.Empty : m_szAppPath; }
        }

        //---------------------------------------------------------------------------------------------
        public delegate void OnStatusEventHandler(Object sender, DataEventArgs e);
        public event OnStatusEventHandler OnStatus;

        //---------------------------------------------------------------------------------------------
        public virtual Result Init(Settings.InstanceSetting objSetting, string szAppPath) {
            // Stores the setting and path that the open, send, receive and status methods read, so
            // Init must be called before them. The base version returns null rather than a Result.
            m_objSetting = objSetting;
            m_szAppPath = szAppPath;

            return null;
        }

        //---------------------------------------------------------------------------------------------
        public int KeepAliveMinutes {
            // Falls back to 0 when Init has not supplied a setting.
            get { return m_objSetting != null ? m_objSetting.m_iKeepAliveMinutes : 0; }
        }

        //--------------------------------------------------------------------
        public int TimeOutSeconds {
            // With no setting this gives 5; otherwise the configured value, raised to at least 2.
            // For example, 1 becomes 2, 2 stays 2 and 30 stays 30.
            get { return m_objSetting != null ? (m_objSetting.m_iTimeoutSeconds >= 2 ? m_objSetting.m_iTimeoutSeconds : 2) : 5; }
        }

        //---------------------------------------------------------------------------------------------
        public Settings.eCommsType CommsType {
            // Unlike the neighbouring properties this one reads the setting with no fallback, so
            // it needs a setting from Init.
            get { return m_objSetting.m_eCommsType; }
        }

        //---------------------------------------------------------------------------------------------
        public string SiteID {
            get { return m_objSetting != null ? m_objSetting.SiteID : string.Empty; }
        }
        //---------------------------------------------------------------------------------------------
        private Settings.InstanceSetting m_objSetting;



        //---------------------------------------------------------------------------------------------
        private readonly Hashtable m_arrInvalidPorts = new Hashtable();



        //--------------------------------------------------------------------
        //--------                    SERIAL                      ------------
        //--------------------------------------------------------------------
        private SerialPortEx _m_objSerialPort;
        /// <summary>
        /// Every assignment goes through this setter. It removes this instance's handlers from the
        /// previous port before attaching them to the new one, so only the current port's packets
        /// and disconnects reach subscribers, and assigning null only detaches. Synchronized locks
        /// on this instance, so getter and setter calls from different threads run one at a time.
        /// </summary>
        private SerialPortEx m_objSerialPort {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return _m_objSerialPort; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_m_objSerialPort != null) {
                    _m_objSerialPort.OnPacketsRecieved -= new SerialPortEx.OnPacketsRecievedEventHandler(m_objSerialPort_OnPacketsRecieved);
                    _m_objSerialPort.OnDisconnect -= new SerialPortEx.OnDisconnectEventHandler(m_objSerialPort_OnDisconnect);
                }
                _m_objSerialPort = value;
                if (_m_objSerialPort != null) {
                    _m_objSerialPort.OnPacketsRecieved += new SerialPortEx.OnPacketsRecievedEventHandler(m_objSerialPort_OnPacketsRecieved);
                    _m_objSerialPort.OnDisconnect += new SerialPortEx.OnDisconnectEventHandler(m_objSerialPort_OnDisconnect);
                }
            }
        }

        //--------------------------------------------------------------------
        private TcpServerEx _m_objTCPServerPort;
        /// <summary>
        /// Same swap-and-rehook pattern as the serial property. The server additionally relays
        /// connect and status events, and each swap detaches all four handlers from the old server.
        /// </summary>
        private TcpServerEx m_objTCPServerPort {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return _m_objTCPServerPort; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_m_objTCPServerPort != null) {
                    _m_objTCPServerPort.OnPacketsRecieved -= new TcpServerEx.OnPacketsRecievedEventHandler(m_objTCPServerPort_OnPacketsRecieved);
                    _m_objTCPServerPort.OnDisconnect -= new TcpServerEx.OnDisconnectEventHandler(m_objTCPServerPort_OnDisconnect);
                    _m_objTCPServerPort.OnConnect -= new TcpServerEx.OnConnectEventHandler(m_objTCPServerPort_OnConnect);
                    _m_objTCPServerPort.Status -= new TcpServerEx.StatusEventHandler(m_objTCPServerPort_Status);
                }
                _m_objTCPServerPort = value;
                if (_m_objTCPServerPort != null) {
                    _m_objTCPServerPort.OnPacketsRecieved += new TcpServerEx.OnPacketsRecievedEventHandler(m_objTCPServerPort_OnPacketsRecieved);
                    _m_objTCPServerPort.OnDisconnect += new TcpServerEx.OnDisconnectEventHandler(m_objTCPServerPort_OnDisconnect);
                    _m_objTCPServerPort.OnConnect += new TcpServerEx.OnConnectEventHandler(m_objTCPServerPort_OnConnect);
                    _m_objTCPServerPort.Status += new TcpServerEx.StatusEventHandler(m_objTCPServerPort_Status);
                }
            }
        }

        //--------------------------------------------------------------------
        private TcpClientEx _m_objTCPClientPort;
        /// <summary>
        /// Only connect and disconnect are hooked on the client. Its incoming data is pulled
        /// through GetPacket in GetReply rather than pushed through an event.
        /// </summary>
        private TcpClientEx m_objTCPClientPort {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return _m_objTCPClientPort; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_m_objTCPClientPort != null) {
                    _m_objTCPClientPort.OnDisconnect -= new TcpClientEx.OnDisconnectEventHandler(m_objTCPClientPort_OnDisconnect);
                    _m_objTCPClientPort.OnConnect -= new TcpClientEx.OnConnectEventHandler(m_objTCPClientPort_OnConnect);
                }
                _m_objTCPClientPort = value;
                if (_m_objTCPClientPort != null) {
                    _m_objTCPClientPort.OnDisconnect += new TcpClientEx.OnDisconnectEventHandler(m_objTCPClientPort_OnDisconnect);
                    _m_objTCPClientPort.OnConnect += new TcpClientEx.OnConnectEventHandler(m_objTCPClientPort_OnConnect);
                }
            }
        }

        //---------------------------------------------------------------------------------------------
        public Result OpenSerialPort() {
            Result objResult = new Result();

            // Each call creates a new port. The setter unhooks any previous port; one still open is
            // closed first, so it gives up its handle.
            if (SerialPortOpen) {
                m_objSerialPort.Close();
            }
            m_objSerialPort = new SerialPortEx("OpenSerialPort", m_szAppPath);

            // Each setting is applied in its own try, so a value the port rejects keeps that
            // property at its default without skipping the rest. For example, port number 3 gives
            // the name "COM3".
            try { m_objSerialPort.PortName = "COM" + m_objSetting.m_iPortNo.ToString(); } catch (Exception) { }
            try { m_objSerialPort.BaudRate = m_objSetting.BaudRate; } catch (Exception) { }
            try { m_objSerialPort.Parity = m_objSetting.Parity; } catch (Exception) { }
            try { m_objSerialPort.StopBits = m_objSetting.StopBits; } catch (Exception) { }
            try { m_objSerialPort.RtsEnable = m_objSetting.RTSEnable; } catch (Exception) { }
            try { m_objSerialPort.DtrEnable = m_objSetting.DTREnable; } catch (Exception) { }
            try { m_objSerialPort.Handshake = m_objSetting.HandShake; } catch (Exception) { }
            try { m_objSerialPort.DataBits = m_objSetting.DataBits; } catch (Exception) { }
            // Port numbers whose Open failed with a "does not exist" message are kept in
            // m_arrInvalidPorts, and Open is not tried again for them on this instance. Nothing in
            // this class removes an entry, so such a port fails at once on every later call. Other
            // Open failures are swallowed and caught by the IsOpen check below.
            if (!m_arrInvalidPorts.Contains(m_objSetting.m_iPortNo)) {
                try {
                    m_objSerialPort.Open();
                } catch (Exception err) {
                    if (err.Message.ToLower().Contains("does not exist")) { //NB had to do this because com ports connected to USB is too long to wait for a port that may not be there
                        if (!m_arrInvalidPorts.Contains(m_objSetting.m_iPortNo)) {
                            m_arrInvalidPorts.Add(m_objSetting.m_iPortNo, m_objSetting.m_iPortNo);
                        }
                    }
                }
            }
            // IsOpen alone decides the result, so any failure swallowed above, including a skipped
            // Open, ends here as an error naming the port number.
            if (!m_objSerialPort.IsOpen) {
                objResult.m_bError = true;
                objResult.m_szError = "Failed To Open Serial Port " + m_objSetting.m_iPortNo.ToString();
            } else {
                ConnectEventArgs objArgs = new ConnectEventArgs();
                objArgs.m_eCommsType = ConnectEventArgs.eCommsType.eSerial;
                objArgs.m_lPortNo = m_objSetting.m_iPortNo;
                objArgs.m_lThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;
                if (OnServerStart != null) {
                    OnServerStart(this, objArgs);
                }

                // Reading starts only after the OnServerStart subscribers have returned, with STX
                // and EOT as the markers. Packets then come in through
                // m_objSerialPort_OnPacketsRecieved.
                m_objSerialPort.StartRead(STX, EOT);

                objResult.m_bError = false;
            }

            return objResult;

        }

        //---------------------------------------------------------------------------------------------
        public bool TcpServerRunning {
            get {
                if (m_objTCPServerPort != null && m_objTCPServerPort.IsRunning) {
                    return true;
                } else {
                    return false;
                }
            }
        }

        //---------------------------------------------------------------------------------------------
        public Result OpenTCPServer() {
            Result objResult = new Result();

            // Assigning through the property detaches the handlers from any earlier server object
            // before hooking the new one.
            m_objTCPServerPort = new TcpServerEx();
            // StartServer reports failure by returning false. The markers go in the order EOT,
            // then STX.
            if (!m_objTCPServerPort.StartServer(m_objSetting.m_iPortNo, m_szAppPath, EOT, STX)) {
                objResult.m_bError = true;
                objResult.m_szError = "Failed To Start TCP Server On Port " + m_objSetting.m_iPortNo.ToString();
            } else {
                ConnectEventArgs objArgs = new ConnectEventArgs();
                objArgs.m_eCommsType = ConnectEventArgs.eCommsType.eTCPIP;
                objArgs.m_lPortNo = m_objSetting.m_iPortNo;
                objArgs.m_lThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;
                if (OnServerStart != null) {
                    OnServerStart(this, objArgs);
                }

                objResult.m_bError = false;
            }

            return objResult;
        }

        //---------------------------------------------------------------------------------------------
        public Result OpenTCPClient() {
            Result objResult = new Result();

            // Disconnect tears down every transport, including the serial port and the TCP server.
            // It leaves m_objTCPClientPort null, so a fresh client is created below on each call.
            Disconnect();

            if (m_objTCPClientPort == null) {
                m_objTCPClientPort = new TcpClientEx();
            }
            // Uses the IP address and port number from the setting. Unlike the serial and server
            // opens, success here raises no OnServerStart.
            TcpClientEx.ConnectResult objConnectResult = m_objTCPClientPort.Connect(m_objSetting.IPAddress, m_objSetting.m_iPortNo);
            if (objConnectResult.m_bError) {
                objResult.m_bError = true;
                objResult.m_szError = "Failed To Connect To " + m_objSetting.IPAddress + " On Port " + m_objSetting.m_iPortNo.ToString();
                // Clearing the failed client means Connected then returns false and SendData
                // reports "Port NULL".
                Disconnect();
            } else {
                objResult.m_bError = false;
            }

            return objResult;
        }

        //---------------------------------------------------------------------------------------------
        public virtual void CloseInstance() {
            // Shuts down the client, the server and the serial port, in that order. Unlike
            // Disconnect, it also clears IsRunning and disposes the TCP client. Each field is
            // nulled through its setter, which detaches this instance's handlers.
            IsRunning = false;

            if (m_objTCPClientPort != null) {
                m_objTCPClientPort.Close();
                m_objTCPClientPort.Dispose();
                m_objTCPClientPort = null;
            }

            if (m_objTCPServerPort != null) {
                m_objTCPServerPort.StopServer();
                m_objTCPServerPort = null;
            }

            if (m_objSerialPort != null) {
                if (m_objSerialPort.IsOpen) {
                    m_objSerialPort.Close();
                }
                m_objSerialPort.Dispose();
                m_objSerialPort = null;
            }
        }

        //---------------------------------------------------------------------------------------------
        public virtual void Disconnect() {
            // Leaves IsRunning unchanged and closes the TCP client without disposing it.
            // OpenTCPClient calls this before connecting and again after a failed connect.
            if (m_objTCPClientPort != null) {
                m_objTCPClientPort.Close();
                m_objTCPClientPort = null;
            }

            if (m_objTCPServerPort != null) {
                m_objTCPServerPort.StopServer();
                m_objTCPServerPort = null;
            }

            if (m_objSerialPort != null) {
                // The port is closed only when open, but disposed in every case before the field
                // is cleared.
                if (m_objSerialPort.IsOpen) {
                    m_objSerialPort.Close();
                }
                m_objSerialPort.Dispose();
                m_objSerialPort = null;
            }
        }



        //---------------------------------------------------------------------------------------------
        private void m_objSerialPort_OnPacketsRecieved(object sender, SerialPortEx.DataEventArgs e) {
            // Runs on the thread that raised the port's event, and that thread's ID is recorded.
            // Subscribers run synchronously. Whatever they leave in ReplyData, or an empty string
            // if none set it, is then copied into the port's event args as the reply.
            DataEventArgs objArgs = new DataEventArgs();
            objArgs.m_arrBytes = e.BytesRecieved;
            objArgs.Message = e.Message;
            objArgs.ThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            if (OnDataRecieved != null) {
                OnDataRecieved(this, objArgs);
            }

            e.ReplyData = objArgs.ReplyData;
        }

        //---------------------------------------------------------------------------------------------
        private void m_objTCPServerPort_OnPacketsRecieved(object sender, TcpServerEx.TCPServerEventArgs e) {
            // Same relay as the serial handler. It is how incoming TCP server traffic is answered,
            // since SendData never writes to the server.
            DataEventArgs objArgs = new DataEventArgs();
            objArgs.m_arrBytes = e.BytesRecieved;
            objArgs.Message = e.Message;
            objArgs.ThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            if (OnDataRecieved != null) {
                OnDataRecieved(this, objArgs);
            }

            e.ReplyData = objArgs.ReplyData;
        }

        //---------------------------------------------------------------------------------------------
        private void m_objSerialPort_OnDisconnect(object sender, SerialPortEx.ConnectEventArgs e) {
            // Only WasConnected is carried over. The port number, the type and the thread ID stay
            // at their defaults of 0, eNone and 0.
            ConnectEventArgs objArgs = new ConnectEventArgs();
            objArgs.m_bWasConnected = e.WasConnected;
            if (OnDisconnect != null) {
                OnDisconnect(this, objArgs);
            }
        }

        //---------------------------------------------------------------------------------------------
        private void m_objTCPServerPort_OnDisconnect(object sender, TcpServerEx.TCPServerEventArgs e) {
            // Passes on the client's IP and the thread ID from the server event, so subscribers
            // can match the disconnect to the earlier OnConnect.
            ConnectEventArgs objArgs = new ConnectEventArgs();
            objArgs.m_bWasConnected = e.WasConnected;
            objArgs.IPAddress = e.ClientIP;
            objArgs.m_lThreadID = e.ThreadID;
            if (OnDisconnect != null) {
                OnDisconnect(this, objArgs);
            }
        }
        
        //---------------------------------------------------------------------------------------------
        public SendResult SendData(string szData) {
            // The outgoing text goes into ReplyData of the OnDataSend args, and the result's error
            // flag and message are copied there just before the event fires.
            SendResult objResult = new SendResult();
            DataEventArgs objArgs = new DataEventArgs();
            objArgs.ReplyData = szData;
            objArgs.ThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            // Demo mode reports success without touching any port.
            if (IsDemo) {
                objResult.m_bError = false;
                objResult.m_szError = string.Empty;
            } else {
                // The setting's comms type picks the transport. eTCPIP sends through the TCP
                // client only, never through the TCP server. Outside demo mode this requires a
                // setting from Init.
                switch (m_objSetting.m_eCommsType) {
                    case Settings.eCommsType.eSerial:
                        if (m_objSerialPort != null) {
                            if (m_objSerialPort.IsOpen) {
                                // A true return falls through with the result's defaults, m_bError
                                // false and an empty message.
                                if (m_objSerialPort.SendReply(szData)) {
                                } else {
                                    objResult.m_bError = true;
                                    objResult.m_szError = "Failed To Send Data";
                                }
                            } else {
                                objResult.m_bError = true;
                                objResult.m_szError = "Interface Not Connected";
                            }
                        } else {
                            objResult.m_bError = true;
                            objResult.m_szError = "Port NULL";
                        }
                        break;
                    case Settings.eCommsType.eTCPIP:
                        if (m_objTCPClientPort != null) {
                            if (m_objTCPClientPort.Connected) {
                                if (m_objTCPClientPort.Send(szData)) {
                                } else {
                                    objResult.m_bError = true;
                                    objResult.m_szError = "Failed To Send Data";
                                    // A failed send that has also dropped the connection is
                                    // reported through OnDisconnect, with thread ID 0 and
                                    // WasConnected false, before OnDataSend fires below.
                                    if (!m_objTCPClientPort.Connected) {
                                        ConnectEventArgs objDCArgs = new ConnectEventArgs();
                                        objDCArgs.m_lThreadID = 0;
                                        if (OnDisconnect != null) {
                                            OnDisconnect(this, objDCArgs);
                                        }
                                    }
                                }
                            } else {
                                objResult.m_bError = true;
                                objResult.m_szError = "Interface Not Connected";
                            }
                        } else {
                            objResult.m_bError = true;
                            objResult.m_szError = "Port NULL";
                        }
                        break;
                    default:
                        objResult.m_bError = true;
                        objResult.m_szError = "Comms Not Supported";
                        break;
                }
            }

            objArgs.IsError = objResult.m_bError;
            objArgs.Message = objResult.m_szError;
            if (OnDataSend != null) {
                OnDataSend(this, objArgs);
            }

            return objResult;
        }

        //---------------------------------------------------------------------------------------------
        public bool ConnectedWithPoll() {
            // Differs from Connected in two ways: demo mode counts as connected, and TCP uses the
            // client's ConnectedWithPoll rather than its Connected property. For eTCPIP only the
            // client counts, so a running TCP server on its own gives false.
            if (IsDemo) {
                return true;
            }
            switch (m_objSetting.m_eCommsType) {
                case Settings.eCommsType.eSerial:
                    if (m_objSerialPort != null && m_objSerialPort.IsOpen) {
                        return true;
                    }
                    break;
                case Settings.eCommsType.eTCPIP:
                    if (m_objTCPClientPort != null && m_objTCPClientPort.ConnectedWithPoll()) {
                        return true;
                    }
                    break;
            }
            return false;
        }

        //---------------------------------------------------------------------------------------------
        public bool SerialPortOpen {
            get { return m_objSerialPort != null && m_objSerialPort.IsOpen; }
        }


        //---------------------------------------------------------------------------------------------
        public bool Connected() {

            // Ignores IsDemo and reads the cached Connected property for TCP. Any comms type other
            // than serial or TCP gives false.
            switch (m_objSetting.m_eCommsType) {

                case Settings.eCommsType.eSerial: {
                        if (m_objSerialPort != null && m_objSerialPort.IsOpen) {
                            return true;
                        }
                    }
                    break;

                case Settings.eCommsType.eTCPIP: {
                        if (m_objTCPClientPort != null) {
                            if (m_objTCPClientPort.Connected)
                                return true;
                            else {
                                return false;
                            }
                        } else {
                            return false;
                        }
                    }
                default: {

                    }
                    break;
            }

            return false;
        }

        //---------------------------------------------------------------------------------------------
        public ReplyResult DemoGetReply(string szReplyData, long threadId) {
            // Always returns a new, error-free ReplyResult, and the outcome goes only to
            // OnDataRecieved. In demo mode a non-empty string becomes ReplyData, while an empty
            // one is reported as the error "No Data"; szReplyData must not be null. Outside demo
            // mode the event carries the error "Not Valid".
            ReplyResult objResult = new ReplyResult();
            DataEventArgs objArgs = null;
            if (IsDemo) {
                objArgs = new DataEventArgs();
                objArgs.ThreadID = threadId;
                if (szReplyData.Length > 0) {
                    objArgs.ReplyData = szReplyData;
                    objArgs.IsError = false;
                    objArgs.Message = string.Empty;
                } else {
                    objArgs.IsError = true;
                    objArgs.Message = "No Data";
                }

                if (OnDataRecieved != null) {
                    OnDataRecieved(this, objArgs);
                }

                return objResult;
            }

            objArgs = new DataEventArgs();
            objArgs.ThreadID = threadId;
            objArgs.ReplyData = string.Empty;
            objArgs.IsError = true;
            objArgs.Message = "Not Valid";
            if (OnDataRecieved != null) {
                OnDataRecieved(this, objArgs);
            }
            return objResult;
        }


        //---------------------------------------------------------------------------------------------
        public ReplyResult GetReply(int iTimeOutSeconds) {
            // Passes iTimeOutSeconds straight to the transport's GetPacket, without the minimum of
            // 2 that TimeOutSeconds applies. The fetched text, or the transport's error message,
            // is copied into the returned ReplyResult.
            ReplyResult objResult = new ReplyResult();
            DataEventArgs objArgs = null;

            if (!IsDemo) {
                switch (m_objSetting.m_eCommsType) {
                    case Settings.eCommsType.eSerial:
                        if (m_objSerialPort != null) {
                            if (m_objSerialPort.IsOpen) {

                                // Serial replies are fetched with STX and EOT as markers, while
                                // the TCP client below uses STX and ETX.
                                SerialPortEx.cGetPacketResult objRes = m_objSerialPort.GetPacket(iTimeOutSeconds, STX, EOT);
                                if (!objRes.m_bError) {
                                    objResult.DataString = objRes.Data;
                                } else {
                                    objResult.m_bError = true;
                                    objResult.ErrorString = objRes.m_szError;
                                }
                            } else {
                                objResult.m_bError = true;
                                objResult.ErrorString = "Interface Not Connected";
                            }
                        } else {
                            objResult.m_bError = true;
                            objResult.ErrorString = "Port NULL";
                        }
                        break;
                    case Settings.eCommsType.eTCPIP:
                        if (m_objTCPClientPort != null) {
                            if (m_objTCPClientPort.Connected) {
                                TcpClientEx.GetPacketResult objRes = m_objTCPClientPort.GetPacket(iTimeOutSeconds, STX, ETX);
                                if (!objRes.m_bError) {
                                    objResult.DataString = objRes.Data;
                                } else {
                                    objResult.m_bError = true;
                                    objResult.ErrorString = objRes.m_szError;
                                }

                            } else {
                                objResult.m_bError = true;
                                objResult.ErrorString = "Interface Not Connected";
                            }
                        } else {
                            objResult.m_bError = true;
                            objResult.ErrorString = "Port NULL";
                        }
                        break;
                    default:
                        objResult.m_bError = true;
                        objResult.ErrorString = "Comms Not Supported";
                        break;
                }

                // Outside demo mode the outcome is raised on OnDataRecieved in every case, errors
                // included, with the text in ReplyData. In demo mode neither a read nor the event
                // happens.
                objArgs = new DataEventArgs();
                objArgs.ThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;
                objArgs.ReplyData = objResult.DataString;
                objArgs.IsError = objResult.m_bError;
                objArgs.Message = objResult.ErrorString;
                if (OnDataRecieved != null) {
                    OnDataRecieved(this, objArgs);
                }
            } else {
                objResult.m_bError = true;
                objResult.ErrorString = "Not valid in demo";
            }

            return objResult;
        }

        //---------------------------------------------------------------------------------------------
        public long Available() {
            // Returns 0 when the port is missing, closed or disconnected, or when the comms type
            // is neither serial nor TCP.
            long lBytesInBuffer = 0;
            switch (m_objSetting.m_eCommsType) {
                case Settings.eCommsType.eSerial:
                    if (m_objSerialPort != null && m_objSerialPort.IsOpen) {
                        lBytesInBuffer = m_objSerialPort.Available;
                    }
                    break;
                case Settings.eCommsType.eTCPIP:
                    if (m_objTCPClientPort != null) {
                        if (m_objTCPClientPort.Connected) {
                            lBytesInBuffer = m_objTCPClientPort.Available;
                        }
                    }
                    break;
            }
            return lBytesInBuffer;
        }


        //---------------------------------------------------------------------------------------------
        private void m_objTCPServerPort_OnConnect(object sender, TcpServerEx.TCPServerEventArgs e) {
            // This is the only connect relay that fills in the type, the port number and the
            // client IP.
            ConnectEventArgs objArgs = new ConnectEventArgs();
            objArgs.m_eCommsType = ConnectEventArgs.eCommsType.eTCPIP;
            objArgs.m_lPortNo = e.PortNo;
            objArgs.IPAddress = e.ClientIP;
            objArgs.m_lThreadID = e.ThreadID;
            if (OnConnect != null) {
                OnConnect(this, objArgs);
            }
        }

        //---------------------------------------------------------------------------------------------
        private void m_objTCPClientPort_OnDisconnect(object sender, TcpServerEx.TCPServerEventArgs e) {
            // Carries WasConnected and the thread ID but no IP address, and its type stays eNone.
            ConnectEventArgs objArgs = new ConnectEventArgs();
            objArgs.m_bWasConnected = e.WasConnected;
            objArgs.m_lThreadID = e.ThreadID;
            if (OnDisconnect != null) {
                OnDisconnect(this, objArgs);
            }
        }
        private void m_objTCPClientPort_OnConnect(object sender, TcpServerEx.TCPServerEventArgs e) {
            // Only the thread ID is carried over. The type stays eNone and the port number stays
            // 0.
            ConnectEventArgs objArgs = new ConnectEventArgs();
            objArgs.m_lThreadID = e.ThreadID;
            if (OnConnect != null) {
                OnConnect(this, objArgs);
            }
        }

        //---------------------------------------------------------------------------------------------
        private void m_objTCPServerPort_Status(object sender, TcpServerEx.TCPServerEventArgs e) {
            // Relays the TCP server's status text with a null byte array, so DataString reads
            // empty for these events.
            DataEventArgs objArgs = new DataEventArgs();
            objArgs.m_arrBytes = null;
            objArgs.Message = e.Message;
            objArgs.ThreadID = e.ThreadID;

            if (OnStatus != null) {
                OnStatus(this, objArgs);
            }

        }

    }
}
