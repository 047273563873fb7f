/*
 * Wraps a TcpClient for both outgoing connections and connections handed over by a listener,
 * adding a bounded connect, framed packet reads and events for connect, send, receive and
 * disconnect. Connect starts an asynchronous socket connect and blocks on an AutoResetEvent that
 * the completion callback signals, giving up after a fixed number of seconds. GetPacket polls
 * Available, then reads one byte at a time through Receive into a GetPacketResult, which searches
 * the growing buffer for optional start and end marker bytes and reports when a packet is
 * complete. Send and Receive use Encoding.Default and raise OnSendData and OnRecieveData on the
 * calling thread.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace LanleRen
{
    public class TcpClientEx : IDisposable
    {

        /// <summary>
        /// Each event here is raised synchronously on whichever thread called Connect, Send,
        /// Receive or Close, and carries a TcpServerEx.TCPServerEventArgs.
        /// </summary>
        public delegate void OnSendDataEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnSendDataEventHandler OnSendData;

        public delegate void OnRecieveDataEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnRecieveDataEventHandler OnRecieveData;

        public delegate void OnDisconnectEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnDisconnectEventHandler OnDisconnect;


        public delegate void OnConnectEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnConnectEventHandler OnConnect;


        /// <summary>
        /// Set by the constructors and set to null only in Dispose, which is why the properties
        /// test it before use.
        /// </summary>
        private TcpClient m_objTCPClient;
        /// <summary>
        /// Signalled by ConnectCompletedWithTimeout and waited on by Connect; Connect closes it and
        /// sets it to null before returning, so each call builds a fresh one.
        /// </summary>
        private AutoResetEvent m_objWaitHandle;
        /// <summary>
        /// Set when Connect's wait runs out, so a completion callback that arrives later does not
        /// touch the handle Connect has already closed.
        /// </summary>
        private bool m_bTimeout;
        /// <summary>
        /// Connect waits this many seconds, multiplied by 1000 for WaitOne's millisecond argument:
        /// 5 gives 5000 ms.
        /// </summary>
        private readonly int m_iConnectTimeoutSeconds = 5;

        /// <summary>
        /// Outcome of Connect: m_bError false means the socket reported connected; m_szError stays
        /// null unless some step records a message.
        /// </summary>
        public class ConnectResult
        {
            public bool m_bError;
            public string m_szError;

            public ConnectResult()
            {

            }
        }

        /// <summary>
        /// Field initializers run before this body, so m_iReceiveTimeout is already 30 here even
        /// though it is declared further down.
        /// </summary>
        public TcpClientEx()
        {
            m_objTCPClient = new TcpClient();
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;
        }

        /// <summary>
        /// Wraps a client that is already connected, such as one returned by
        /// TcpListener.AcceptTcpClient, and applies the same 30 ms receive timeout.
        /// </summary>
        public TcpClientEx(TcpClient objClient)
        {
            m_objTCPClient = objClient;
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;

        }

        /// <summary>
        /// Connect to a remote device
        /// </summary>
        /// <param name="szIPAddress"></param>
        /// <param name="iPort"></param>
        /// <returns></returns>
        public ConnectResult Connect(string szIPAddress, int iPort)
        {
            // Steps run in a fixed order: parse the address, start BeginConnect, wait on the
            // handle, close the handle, then check Socket.Connected; once a step fails, the later
            // steps are skipped by the null and error checks.
            IAsyncResult objAsyncResult = null;
            IPEndPoint objEndPoint = null;
            ConnectResult objConnectResult = new ConnectResult();

            m_bTimeout = false;
            // Recorded before any step can fail, so PortNo reports the requested port even for a
            // failed attempt.
            m_lPortNo = iPort;
            if (m_objWaitHandle == null)
                m_objWaitHandle = new AutoResetEvent(false);

            if (m_objTCPClient.Client != null)
            {

                // Get IP Endpoint
                try
                {
                    // IPAddress.Parse takes only a literal IPv4 or IPv6 address; a host name
                    // throws and is reported as a parse error.
                    objEndPoint = new IPEndPoint(System.Net.IPAddress.Parse(szIPAddress), iPort);
                }
                catch (Exception objException)
                {
                    objEndPoint = null;
                    objConnectResult.m_bError = true;
                    objConnectResult.m_szError = "Failed To Parse IP: " + objException.Message;
                }

                if (objEndPoint != null)
                {
                    try
                    {
                        // The socket itself is passed as the state object so the callback can call
                        // EndConnect on it.
                        objAsyncResult = m_objTCPClient.Client.BeginConnect(objEndPoint, ConnectCompletedWithTimeout, m_objTCPClient.Client);
                    }
                    catch (Exception objException)
                    {
                        objConnectResult.m_bError = true;
                        objConnectResult.m_szError = "BeginConnect Error: " + objException.Message;
                    }

                    if (objAsyncResult != null)
                    {
                        try
                        {
                            // WaitOne returns true when the callback signals in time, so its
                            // negation is the error flag.
                            objConnectResult.m_bError = !m_objWaitHandle.WaitOne(m_iConnectTimeoutSeconds * 1000, false);
                        }
                        catch (Exception objException)
                        {
                            objConnectResult.m_bError = true;
                            objConnectResult.m_szError = "WaitOne Error: " + objException.Message;
                        }

                        if (!objConnectResult.m_bError)
                        {
                            Thread.Sleep(20);
                        }
                        else
                        {
                            objConnectResult.m_szError = "TimeOut Waiting For Connecton";
                            // Marks the attempt as timed out so ConnectCompletedWithTimeout skips
                            // Set if the connect completes after this point.
                            m_bTimeout = true;
                        }
                    }
                }
            }
            else
            {
                // A closed client has no socket to connect with.
                objConnectResult.m_bError = true;
                objConnectResult.m_szError = "Client Closed";
            }

            // The handle is closed on every path, success or failure, so it lives only for one
            // call.
            if (m_objWaitHandle != null)
            {
                try
                {
                    m_objWaitHandle.Close();
                }
                catch (Exception objException)
                {
                    objConnectResult.m_szError = "CloseHandle Error: " + objException.Message;
                }
                m_objWaitHandle = null;
            }

            // Check If Connected
            if (!objConnectResult.m_bError && m_objTCPClient != null && m_objTCPClient.Client != null)
            {
                try
                {
                    // Reached only when no earlier step failed; OnConnect fires only if the socket
                    // really reports connected.
                    if (m_objTCPClient.Client.Connected == true)
                    {
                        if (OnConnect != null)
                            OnConnect(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Connected", false,
                                null, m_objTCPClient.Client.Connected, PortNo));
                    }
                    else
                    {
                        // The callback also completes for a refused connection.
                        objConnectResult.m_bError = true;
                        objConnectResult.m_szError = "Connection Refused";
                    }

                }
                catch (Exception) { }
            }


            return objConnectResult;
        }

        /// <summary>
        /// Completion callback for BeginConnect, run on a thread other than the one blocked in
        /// Connect. Errors from EndConnect and Connected are swallowed here; Connect learns the
        /// outcome by reading Socket.Connected after the wait.
        /// </summary>
        protected void ConnectCompletedWithTimeout(IAsyncResult iResult)
        {
            bool bConnected = false;
            Socket objClient;

            try
            {


                objClient = (Socket)iResult.AsyncState;
                if (objClient != null)
                {
                    try
                    {
                        objClient.EndConnect(iResult);
                    }
                    catch { }
                    try
                    {
                        bConnected = objClient.Connected;
                    }
                    catch { }
                }
            }
            catch
            { }

            // After a timeout Connect has closed or is closing the handle, so the signal is
            // skipped; any failure of Set is ignored.
            if (m_bTimeout == false)
            {
                try
                {
                    m_objWaitHandle.Set();
                }
                catch (Exception) { }
            }


        }

        private long m_lPortNo;
        /// <summary>
        /// The port passed to the last Connect call; it stays 0 for a client built from an accepted
        /// TcpClient, since only Connect assigns it.
        /// </summary>
        public long PortNo
        {
            get
            {
                return m_lPortNo;
            }
        }

        /// <summary>
        /// IPEndPoint.ToString gives address:port for IPv4; with no socket, or when RemoteEndPoint
        /// throws or is null, the result is 0.0.0.0.
        /// </summary>
        public string IPAddress
        {
            get
            {
                string szIP = "0.0.0.0";
                if (m_objTCPClient != null && m_objTCPClient.Client != null)
                {
                    try
                    {
                        szIP = m_objTCPClient.Client.RemoteEndPoint.ToString();
                    }
                    catch { }
                }

                return szIP;
            }
        }

        /// <summary>
        /// Collects received bytes for one reply and, through PacketComplete, cuts the text between
        /// the marker bytes out of them. A marker value of 0 means that marker is not used.
        /// </summary>
        public class GetPacketResult
        {
            public bool m_bError;
            public bool TimeOut { get; set; }
            public string m_szError = string.Empty;
            private string m_szData = string.Empty;
            private byte[] m_arrBytes;
            private int m_iStartMarkerPos = -1;
            private int m_iEndMarkerPos = -1;
            private readonly byte m_iStartMarker;
            private readonly byte m_iEndMarker;

            public GetPacketResult(byte iStartMarker, byte iEndMarker)
            {
                m_iStartMarker = iStartMarker;
                m_iEndMarker = iEndMarker;
            }

            /// <summary>
            /// Fields are separated by the EOT character and counted from 1: for Data
            /// A&lt;EOT&gt;B, field 2 gives B. Field 0, a negative field or one past the last field
            /// raises the index exception and yields an empty string.
            /// </summary>
            public string ReplyString(int iField)
            {
                string szReply = string.Empty;
                string[] arrReply = Data.Split((char)InstanceBase.EOT);

                try
                {
                    szReply = arrReply[iField - 1];
                }
                catch (Exception) { szReply = string.Empty; }
                return szReply;
            }

            /// <summary>
            /// Converts a field with the Visual Basic conversion routine; any failure gives 0.0, so
            /// a missing field and a real 0 look the same.
            /// </summary>
            public double ReplyDouble(int iField)
            {
                double dReply = 0.0;
                try
                {
                    dReply = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(ReplyString(iField));
                }
                catch
                {
                    dReply = 0.0;
                }
                return dReply;
            }

            /// <summary>
            /// Holds the text built by the most recent PacketComplete read, empty until then.
            /// </summary>
            public string Data
            {
                get
                {
                    if (m_szData != null)
                        return m_szData;
                    return string.Empty;
                }

            }

            public void AddData(byte[] arrBytes, int lBytesToAdd)
            {
                AddToArray(arrBytes, ref m_arrBytes, lBytesToAdd);
            }


            /// <summary>
            /// Reading this property does work: it clears Data, finds the marker positions and
            /// rebuilds Data, so it must be read after each AddData for Data to be current.
            /// </summary>
            public bool PacketComplete
            {
                get
                {
                    m_szData = string.Empty;

                    if (m_arrBytes != null && m_arrBytes.Length > 0)
                    {
                        // With no start marker the data is taken to begin at index 0.
                        if (m_iStartMarker > 0)
                        {
                            // Marker positions are found once and kept, since the buffer only
                            // grows at its end and earlier indexes never move.
                            if (m_iStartMarkerPos == -1)
                            {
                                for (int x = 0; x < m_arrBytes.Length; x++)
                                {
                                    if (m_arrBytes[x] == m_iStartMarker)
                                    {
                                        m_iStartMarkerPos = x;
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            m_iStartMarkerPos = 0;
                        }

                        if (m_iEndMarker > 0)
                        {
                            if (m_iEndMarkerPos == -1)
                            {
                                for (int x = 0; x < m_arrBytes.Length; x++)
                                {
                                    if (m_arrBytes[x] == m_iEndMarker)
                                    {
                                        m_iEndMarkerPos = x;
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            m_iEndMarkerPos = 0;
                        }

                        if (m_iEndMarker > 0)
                        {
                            // Worked case with start marker 2, end marker 3 and bytes 2, 65, 66,
                            // 3: start is at 0, end at 3, so 3 - 0 - 1 = 2 bytes are copied from
                            // index 1. With the start marker absent its position stays -1, so the
                            // copy starts at 0 and takes every byte before the end marker.
                            if (m_iEndMarkerPos > 0)
                            {
                                int iNumBytes = m_iEndMarkerPos - m_iStartMarkerPos - 1;
                                var arrData = new byte[iNumBytes];
                                Array.Copy(m_arrBytes, m_iStartMarkerPos + 1, arrData, 0, iNumBytes);
                                m_szData = Utilities.ConvertByteArrayToString(arrData);
                                return true;

                            }
                        }
                        else
                        {
                            // Without an end marker Data shows everything received so far, but the
                            // packet never reports complete, so GetPacket keeps reading until a
                            // timeout or disconnect.
                            m_szData = Utilities.ConvertByteArrayToString(m_arrBytes);
                        }
                    }

                    return false;
                }
            }

            /// <summary>
            /// Grows arrMain by lBytesToAdd and copies that many bytes from the start of arrToAdd
            /// onto its end: 3 existing bytes plus 2 give a 5-byte array with the new bytes at
            /// indexes 3 and 4.
            /// </summary>
            private static void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
            {
                long lOldSize = 0L;

                if (arrMain != null)
                {
                    lOldSize = arrMain.Length;
                    Array.Resize(ref arrMain, (int)(lOldSize + lBytesToAdd));
                }
                else
                {
                    arrMain = new byte[(int)lBytesToAdd];
                }

                Array.Copy(arrToAdd, 0L, arrMain, lOldSize, lBytesToAdd);
            }

        }


        /// <summary>
        /// Reads until the result reports a complete packet, the link drops, or no byte arrives
        /// before the timer is due; failures are reported through m_bError and m_szError in the
        /// result.
        /// </summary>
        public GetPacketResult GetPacket(int iTimeOutSecs, byte iStartMarker, byte iEndMarker)
        {
            var objPacketResult = new GetPacketResult(iStartMarker, iEndMarker);

            int iAvail = 0;
            var objTimer = new WaitTimer(0);
            long lTotalBytesRead = 0L;
            // A one-byte buffer makes each Receive read a single byte, so PacketComplete is
            // checked after every byte and nothing past the end marker is taken from the socket.
            var arrBytes = new byte[1];

            while (true)
            {
                if (!Connected)
                {
                    objPacketResult.m_bError = true;
                    objPacketResult.m_szError = "Disconnected";
                    return objPacketResult;
                }


                objTimer.TimeOutSeconds = iTimeOutSecs;
                arrBytes.Initialize();

                // Wait For x Seconds To Have Something To Receive
                iAvail = -1;

                // A 10 ms socket receive timeout keeps each Receive call short; Receive turns a
                // timeout into -1.
                ReceiveTimeOut = 10;
                while (iAvail < 1 && !objTimer.TimerNowDue)
                {
                    iAvail = Available;
                    if (iAvail >= 1)
                    {
                        break;
                    }

                    if (!Connected)
                    {
                        objPacketResult.m_bError = true;
                        objPacketResult.m_szError = "Disconnected";
                        return objPacketResult;
                    }


                    Thread.Sleep(10);
                }


                // The wait ended with nothing available, which sets both the error flag and
                // TimeOut.
                if (iAvail < 1)
                {
                    objPacketResult.m_bError = true;
                    objPacketResult.m_szError = "TimeOut";
                    objPacketResult.TimeOut = true;
                    return objPacketResult;
                }

                try
                {
                    iAvail = Receive(ref arrBytes);
                }
                catch
                {
                    objPacketResult.m_bError = true;
                    objPacketResult.m_szError = "TimeOut";
                    break;
                }

                // A result of 0 or -1 adds nothing and the loop waits again.
                if (iAvail > 0)
                {
                    lTotalBytesRead += iAvail;
                    objPacketResult.AddData(arrBytes, iAvail);
                    if (objPacketResult.PacketComplete)
                        break;
                }

            }

            return objPacketResult;
        }


        /// <summary>
        /// Stronger test than Connected: Poll with SelectRead returns true when data is waiting or
        /// the peer has closed, so readable with 0 bytes available is taken as a closed connection.
        /// Any exception or missing socket gives false.
        /// </summary>
        public bool ConnectedWithPoll()
        {
            bool bConnected = false;

            try
            {
                if (m_objTCPClient != null)
                {
                    if (m_objTCPClient.Client != null)
                    {
                        if (m_objTCPClient.Client.Connected == true)
                        {
                            // The Poll timeout is in microseconds, so 1000 waits at most 1 ms.
                            var bReadable = m_objTCPClient.Client.Poll(1000, SelectMode.SelectRead);
                            var bNoneAvailable = (m_objTCPClient.Client.Available == 0);
                            if (bReadable && bNoneAvailable)
                                bConnected = false;
                            else
                                bConnected = true;
                        }
                        else
                            return false;
                    }
                    else
                        return false;
                }
                else
                    return false;
            }

            catch
            {
                return false;
            }

            // Sleep(0) gives up the rest of the time slice before returning false.
            if (bConnected == false)
                Thread.Sleep(0);


            return bConnected;
        }

        /// <summary>
        /// Socket.Connected reflects the state after the last socket operation, so a peer that went
        /// away can still read as connected until a send or receive fails; ConnectedWithPoll checks
        /// more closely.
        /// </summary>
        public bool Connected
        {
            get
            {
                bool bConnected = false;

                try
                {
                    if (m_objTCPClient != null && m_objTCPClient.Client != null)
                    {
                        bConnected = m_objTCPClient.Client.Connected;
                    }
                }
                catch
                {
                    bConnected = false;
                }

                return bConnected;
            }
        }



        /// <summary>
        /// Encoding.Default is also what Receive uses to decode, so text round-trips between Send
        /// and Receive on this class.
        /// </summary>
        private static byte[] ConvertStringToByteArray(string stringToConvert)
        {
            return Encoding.Default.GetBytes(stringToConvert);

        }

        /// <summary>
        /// Raises OnSendData before sending and again, with the error flag, if sending fails;
        /// returns true only when the socket accepted every byte.
        /// </summary>
        public bool Send(string szData)
        {
            byte[] arrData = ConvertStringToByteArray(szData);

            if (OnSendData != null)
                OnSendData(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Sending: " + szData, false, null, true, PortNo));


            int iBytesSent;
            try
            {
                if (m_objTCPClient.Client != null)
                {
                    iBytesSent = m_objTCPClient.Client.Send(arrData, 0, arrData.Length, SocketFlags.None);
                }
                else
                {
                    iBytesSent = -1;
                    if (OnSendData != null)
                        OnSendData(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " + szData + " Not Connected", true, null, true, PortNo));
                }
            }
            catch (Exception objException)
            {
                iBytesSent = -1;
                if (OnSendData != null)
                    OnSendData(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " + szData + " Ex: " + objException.Message, true, null, true, PortNo));
            }


            if (iBytesSent == arrData.Length)
                return true;
            else
                return false;

        }

        /// <summary>
        /// The reply wait runs whether Send returned true or false.
        /// </summary>
        public GetPacketResult SendAndGetReply(string szData, int iTimeout, byte iStartMarker, byte iEndMarker)
        {
            Send(szData);
            return GetPacket(iTimeout, iStartMarker, iEndMarker);
        }

        /// <summary>
        /// Milliseconds applied to TcpClient.ReceiveTimeout; both constructors push this value to
        /// the client.
        /// </summary>
        private int m_iReceiveTimeout = 30; // Milliseconds

        public int ReceiveTimeOut
        {
            get
            {
                return m_iReceiveTimeout;

            }

            // Only a changed value reaches the TcpClient; if setting it there throws, the stored
            // value still changes.
            set
            {
                if (m_iReceiveTimeout != value)
                {
                    m_iReceiveTimeout = value;
                    if (m_objTCPClient != null)
                    {
                        try
                        {
                            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout;
                        }
                        catch (Exception) { }
                    }
                }
            }
        }


        /// <summary>
        /// Returns the byte count from Socket.Receive, which is 0 when the peer has closed its
        /// side, or -1 for any exception, including a receive timeout. OnRecieveData gets the whole
        /// buffer array, while its message text covers only the iResult bytes read.
        /// </summary>
        public int Receive(ref byte[] bytes)
        {
            int iResult;
            string szData;

            try
            {
                iResult = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None);
            }
            catch
            {
                iResult = -1;
            }

            if (iResult > 0)
            {
                szData = Encoding.Default.GetString(bytes, 0, iResult);
                if (OnRecieveData != null)
                    OnRecieveData(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Recv: " + szData, false, bytes, true, PortNo));
            }


            return iResult;
        }

        /// <summary>
        /// Errors and a missing socket both read as 0 bytes, so callers treat them like an empty
        /// buffer.
        /// </summary>
        public int Available
        {
            get
            {
                int iBytesAvailable = 0;
                if (m_objTCPClient != null && m_objTCPClient.Client != null)
                {
                    try
                    {
                        iBytesAvailable = m_objTCPClient.Client.Available;
                    }
                    catch { iBytesAvailable = 0; }

                }

                return iBytesAvailable;
            }
        }

        /// <summary>
        /// Raises OnDisconnect even when there is no client to close; WasConnected in the event is
        /// the state read just before closing.
        /// </summary>
        public void Close()
        {
            bool bIsConnected = false;

            if (m_objTCPClient != null)
            {
                bIsConnected = m_objTCPClient.Connected;
                try
                {
                    m_objTCPClient.Close();
                }
                catch (Exception) { }
            }


            if (OnDisconnect != null)
                OnDisconnect(this, new TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Disconnected", false, null, bIsConnected, PortNo));


        }

        #region "IDisposable Support"
        // To detect redundant calls
        private bool disposedValue;

        /// <summary>
        /// Closes the wait handle and the client and nulls both, after which members that use
        /// m_objTCPClient see null. A call with disposing false only marks the object disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (m_objWaitHandle != null)
                    {
                        try
                        {
                            m_objWaitHandle.Close();

                        }
                        catch (Exception) { }
                        m_objWaitHandle = null;
                    }
                    if (m_objTCPClient != null)
                    {
                        try
                        {
                            m_objTCPClient.Close();
                        }
                        catch (Exception) { }

                        m_objTCPClient = null;
                    }
                }
            }

            disposedValue = true;
        }

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
