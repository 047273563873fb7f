/*
 * Listens for TCP connections on one port on all local addresses and starts a TcpSessionEx for
 * each accepted client. StartServer stops any earlier listener, starts the TcpListener and a
 * background thread running DoListen, which blocks in AcceptTcpClient, wraps each client in
 * TcpClientEx and hands it with the marker bytes to a new session. Client and session events are
 * forwarded to this class's Status, OnPacketsRecieved and OnDisconnect on the listen or session
 * threads that raise them. StopServer sets the static TcpSessionEx.AbortSessions flag, which every
 * session checks, and stops the listener.
 */
using System;
using System.Linq;
using System.Text;

using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace LanleRen
{
    public class TcpServerEx
    {
        /// <summary>
        /// Event data shared by the server, session and client classes. All fields are set in the
        /// constructor except BytesRecieved and ReplyData; an OnPacketsRecieved handler sets
        /// ReplyData and the session sends it back.
        /// </summary>
        public class TCPServerEventArgs : EventArgs
        {
            private long m_lThreadID;
            private string m_szMessage = string.Empty;
            private string m_szClientIP = string.Empty;
            private byte[] m_arrBytesRecieved;
            private long m_lPortNo;
            private bool m_bError;
            private string m_szReplyMsg;
            private bool m_bWasConnected;
            /// <summary>
            /// Meaning depends on the raiser: TcpClientEx.Close passes the socket state read before
            /// closing, while the other raisers pass a fixed true or false.
            /// </summary>
            public bool WasConnected
            {
                get
                {
                    return m_bWasConnected;
                }
            }
            public byte[] BytesRecieved
            {
                get
                {
                    return m_arrBytesRecieved;

                }
                set
                {
                    m_arrBytesRecieved = value;
                }
            }

            /// <summary>
            /// Null reads as empty; the session treats an empty reply as no reply.
            /// </summary>
            public string ReplyData
            {
                get
                {
                    if (m_szReplyMsg == null)
                        return string.Empty;
                    else
                        return m_szReplyMsg;
                }
                set
                {
                    m_szReplyMsg = value;
                }
            }

            public bool IsError
            {
                get
                {
                    return m_bError;
                }
            }

            public long ThreadID
            {
                get
                {
                    return m_lThreadID;
                }
            }

            public string ClientIP
            {
                get
                {
                    if (m_szClientIP == null)
                        return string.Empty;
                    else
                        return m_szClientIP;
                }
            }

            public long PortNo
            {
                get
                {
                    return m_lPortNo;
                }
            }

            public string Message
            {
                get
                {
                    return m_szMessage;
                }
            }
            /// <summary>
            /// The byte array is stored as given, not copied, so the receiver sees any later change
            /// to it.
            /// </summary>
            public TCPServerEventArgs(long lThreadID, string szClientIP, string szMessage, bool bError, byte[] arrBytesRecieved, bool bWasConnected, long lPortNo)
            {
                m_lThreadID = lThreadID;
                m_szClientIP = szClientIP;
                m_szMessage = szMessage;
                m_bError = bError;
                m_bWasConnected = bWasConnected;
                m_arrBytesRecieved = arrBytesRecieved;
                m_lPortNo = lPortNo;
            }
        }

        public delegate void StatusEventHandler(object sender, TCPServerEventArgs e);
        public event StatusEventHandler Status;

        /// <summary>
        /// Set true only after TcpListener.Start succeeds; DoListen loops while it stays true, and
        /// StopServer clears it.
        /// </summary>
        private bool m_bRunning;
        public bool IsRunning
        {
            get
            {
                return m_bRunning;
            }
        }



        public delegate void OnConnectEventHandler(object sender, TCPServerEventArgs e);
        public event OnConnectEventHandler OnConnect;


        public delegate void OnDisconnectEventHandler(object sender, TCPServerEventArgs e);
        public event OnDisconnectEventHandler OnDisconnect;




        public delegate void OnPacketsRecievedEventHandler(object sender, TCPServerEventArgs e);
        public event OnPacketsRecievedEventHandler OnPacketsRecieved;


        private int m_iPort;
        private TcpListener m_Listener;



        private Thread m_ListenThread;

        /// <summary>
        /// The marker parameters come end first, then start, and are passed in that order to each
        /// session. Returns true only when the listener started and the listen thread was created;
        /// if the thread fails to start, StopServer runs and the result is false.
        /// </summary>
        public bool StartServer(int iPort, string szAppPath, byte iEndMarker, byte iStartMarker)
        {
            m_iPort = iPort;
            m_iEndMarker = iEndMarker;
            m_iStartMarker = iStartMarker;
            m_szAppPath = szAppPath;


            // The listener in use is stopped first, so a start on another port can replace it.
            StopServer();
            // An existing listener is kept when it is bound to the same port, so a restart on that
            // port reuses the object.
            if (m_Listener == null || ((IPEndPoint)m_Listener.LocalEndpoint).Port != m_iPort)
            {
                m_Listener = new TcpListener(IPAddress.Any, m_iPort);
            }

            // AbortSessions is static, so clearing it here lets new sessions run and also affects
            // sessions of any other server instance.
            TcpSessionEx.AbortSessions = false;

            int lThreadID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                m_Listener.Start();
                m_bRunning = true;
            }
            catch
            {


                if (Status != null)
                    Status(this, new TCPServerEventArgs(lThreadID, string.Empty, "Cannot Start Server", true, null, false, m_iPort));
                m_bRunning = false;
            }

            if (m_bRunning)
            {
                m_ListenThread = new Thread(DoListen);
                m_ListenThread.Name = "TCP Listen Thread";

                try
                {
                    m_ListenThread.Start();
                }
                catch (Exception objException)
                {
                    m_ListenThread = null;
                    if (Status != null)
                        Status(this, new TCPServerEventArgs(lThreadID, string.Empty, "Listen Thread Start Failed: " + objException.Message, true, null, false, m_iPort));
                }

                if (m_ListenThread != null)
                {
                    if (Status != null)
                        Status(this, new TCPServerEventArgs(lThreadID, string.Empty, "Server Started On Port: " + iPort.ToString(), false, null, false, m_iPort));
                }
                else
                {
                    StopServer();
                }
            }

            return m_bRunning;
        }

        /// <summary>
        /// Static helper using Encoding.Default, the same encoding TcpClientEx uses for sending and
        /// receiving.
        /// </summary>
        public static byte[] ConvertStringToByteArray(string stringToConvert)
        {
            return Encoding.Default.GetBytes(stringToConvert);

        }

        private string m_szAppPath = string.Empty;

        private byte m_iEndMarker;
        private byte m_iStartMarker;

        /// <summary>
        /// Runs on the listen thread. AcceptTcpClient blocks until a client arrives; StopServer
        /// stopping the listener makes it throw, and with m_bRunning false the loop ends. Any other
        /// accept failure just retries.
        /// </summary>
        private void DoListen()
        {
            try
            {

                while (m_bRunning)
                {
                    TcpClient objClient;
                    try
                    {
                        // Synchronous
                        objClient = m_Listener.AcceptTcpClient();
                    }
                    catch
                    {
                        if (!m_bRunning)
                        {
                            objClient = null;
                            break;
                        }

                        objClient = null;
                    }

                    if (objClient != null)
                    {
                        TcpClientEx objNewClient = new TcpClientEx(objClient);

                        TCPServerEventArgs objArgs = new TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, objNewClient.IPAddress, "Connected", false, null, false, m_iPort);
                        // A handler's fault must not end this thread, or no other client is accepted.
                        try
                        {
                            if (OnConnect != null)
                                OnConnect(this, objArgs);
                        }
                        catch (Exception)
                        {
                        }

                        // The client's events are hooked before the session starts, so sends,
                        // receives and the final Close are all forwarded to Status.
                        objNewClient.OnSendData += Client_OnSendData;
                        objNewClient.OnRecieveData += Client_OnRecieveData;
                        objNewClient.OnDisconnect += Client_OnDisconnect;

                        LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "Communication Started From " + objNewClient.IPAddress);

                        // Each session starts its own thread, so this loop goes straight back to
                        // accepting.
                        TcpSessionEx objSession = new TcpSessionEx(objNewClient, m_iEndMarker, m_iStartMarker, m_szAppPath );
                        objSession.OnDisconnect += Session_OnDisconnect;
                        objSession.OnPacketsRecieved += Session_OnPacketsRecieved;
                        objSession.Status += Session_Status;
                        try
                        {
                            objSession.Start(m_iEndMarker, m_iStartMarker);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
                return;
            }
        }



        /// <summary>
        /// Raised from the session thread when the session ends; the server unhooks itself from
        /// that session before passing the event on.
        /// </summary>
        private void Session_OnDisconnect(object sender, TCPServerEventArgs e)
        {
            TcpSessionEx objSession = (TcpSessionEx)sender;
            objSession.OnDisconnect -= Session_OnDisconnect;
            objSession.OnPacketsRecieved -= Session_OnPacketsRecieved;
            objSession.Status -= Session_Status;

            if (OnDisconnect != null)
                OnDisconnect(sender, e);
        }





        private void Client_OnSendData(object sender, TCPServerEventArgs e)
        {
            if (Status != null)
                Status(sender, e);
        }

        public void Client_OnRecieveData(object sender, TCPServerEventArgs e)
        {
            if (Status != null)
                Status(sender, e);
        }

        /// <summary>
        /// Raised by TcpClientEx.Close when the session closes the client; forwards it to Status
        /// and then unhooks, so no later event from that client reaches this server.
        /// </summary>
        public void Client_OnDisconnect(object sender, TCPServerEventArgs e)
        {
            if (Status != null)
                Status(sender, e);
            TcpClientEx objClient = (TcpClientEx)sender;
            objClient.OnSendData -= Client_OnSendData;
            objClient.OnRecieveData -= Client_OnRecieveData;
            objClient.OnDisconnect -= Client_OnDisconnect;
        }


        private void Session_OnPacketsRecieved(object sender, TCPServerEventArgs e)
        {
            if (OnPacketsRecieved != null)
                OnPacketsRecieved(sender, e);
        }


        private void Session_Status(object sender, TCPServerEventArgs e)
        {
            if (Status != null)
                Status(sender, e);
        }


        /// <summary>
        /// Also called at the start of StartServer, so every start raises the two stop messages on
        /// Status. Sessions notice AbortSessions at their next check, not at once; this method does
        /// not wait for them.
        /// </summary>
        public bool StopServer()
        {
            m_bRunning = false;

            if (Status != null)
                Status(this, new TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, string.Empty, "Trying To Stop Server", false, null, true, m_iPort));

            TcpSessionEx.AbortSessions = true;

            if (m_Listener != null)
            {
                // terminate server socket listen and destroy the socket
                m_Listener.Stop();
                // Waits in 50 ms steps while the listener's socket reports connected.
                while (m_Listener.Server.Connected)
                    Thread.Sleep(50);
            }


            m_bRunning = false;
            if (Status != null)
                Status(this, new TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, string.Empty, "Server Stopped", false, null, true, m_iPort));
            return true;
        }
    }
}
