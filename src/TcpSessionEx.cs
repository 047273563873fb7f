/*
 * Serves one accepted client on its own thread. Start launches DoWork, which repeatedly calls
 * GetClientPacket with a 60-second wait, raises OnPacketsRecieved for each complete packet and
 * sends back any ReplyData a handler set. The loop ends when the packet text is DISCONNECT, when
 * the static AbortSessions flag is set, or when the connection is found closed;
 * CloseSessionConnection then raises OnDisconnect and closes and disposes the client. A single
 * ClientPacket object is reused across reads, and the abort flag is shared by all sessions in the
 * process.
 */
using System;

using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace LanleRen
{
    public class TcpSessionEx
    {
        #region "Events"

        public delegate void StatusEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event StatusEventHandler Status;



        #endregion

        public delegate void OnDisconnectEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnDisconnectEventHandler OnDisconnect;


        public delegate void OnPacketsRecievedEventHandler(object sender, TcpServerEx.TCPServerEventArgs e);
        public event OnPacketsRecievedEventHandler OnPacketsRecieved;


        /// <summary>
        /// Static and shared by every session: TcpServerEx sets it in StopServer and clears it in
        /// StartServer, and DoWork and GetClientPacket read it.
        /// </summary>
        private static bool m_bEndSessions;
        public static bool AbortSessions
        {
            get
            {
                return m_bEndSessions;
            }
            set
            {
                m_bEndSessions = value;
            }
        }

        private TcpClientEx m_objClient;

        private string m_szAppPath = string.Empty;
        /// <summary>
        /// The marker bytes given here are overwritten by Start with the values it receives.
        /// </summary>
        public TcpSessionEx(TcpClientEx objClient, byte iEndMarker, byte iStartMarker, string szAppPath)
        {
            m_objClient = objClient;
            m_iEndMarker = iEndMarker;
            m_iStartMarker = iStartMarker;
            m_szAppPath = szAppPath;
        }

        private Thread m_objDoWorkThread;
        private ClientPacket m_objClientPacket;

        private int m_lThreadID;


        private long m_lClientPortNo;
        private byte m_iEndMarker;
        private byte m_iStartMarker;
        /// <summary>
        /// The same EOT separator that GetPacketResult.ReplyString splits fields on.
        /// </summary>
        const char FIELD_SEP = (char)InstanceBase.EOT;


        /// <summary>
        /// Returns false when the thread could not be started; the session then never reads and
        /// never raises OnDisconnect.
        /// </summary>
        public bool Start(byte iEndMarker, byte iStartMarker)
        {
            m_iEndMarker = iEndMarker;
            m_iStartMarker = iStartMarker;


            m_objDoWorkThread = new Thread(DoWork);
            m_objDoWorkThread.Name = "TCPSession Start";
            try
            {
                m_objDoWorkThread.Start();
            }
            catch
            {
                m_objDoWorkThread = null;
            }

            if (m_objDoWorkThread != null)
                return true;
            else
                return false;
        }


        public string ClientIP
        {
            get
            {
                string szIP = "0.0.0.0";
                if (m_objClient != null)
                {
                    try
                    {
                        szIP = m_objClient.IPAddress;
                    }
                    catch { }
                }

                return szIP;
            }
        }

        /// <summary>
        /// Comes from TcpClientEx.PortNo, which only Connect assigns, so for an accepted client
        /// this reads 0.
        /// </summary>
        public long PortNo
        {
            get
            {
                if (m_objClient != null)
                {
                    return m_objClient.PortNo;
                }
                return 0;
            }
        }

        private void DoWork()
        {
            m_lThreadID = Thread.CurrentThread.ManagedThreadId;

            if (Status != null)
                Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " + ClientIP, false, null, true, PortNo));
            bool bFinish = false;


            string[] arrStrings;
            // The client's port is taken from the text after the colon, so a.b.c.d:49152 gives
            // 49152; an IPv6 endpoint splits into more than two parts and leaves the port 0.
            arrStrings = ClientIP.Split(':');
            if (arrStrings.Length == 2)
            {
                try
                {
                    m_lClientPortNo = Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(arrStrings[1]);
                }
                catch
                {
                    m_lClientPortNo = 0;
                }
            }

            while (!bFinish)
            {

                // A 60-second wait that ends without a complete packet does not end the session;
                // the loop carries on while the client stays connected.
                ClientPacket objClientPacket = GetClientPacket(60, m_iEndMarker, m_iStartMarker);
                if (objClientPacket.PacketComplete)
                {
                    TcpServerEx.TCPServerEventArgs objArgs = new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, objClientPacket.DataString, false, objClientPacket.m_arrBytes, true, PortNo);
                    // The DISCONNECT command ends the session without raising OnPacketsRecieved or
                    // sending a reply.
                    if (objClientPacket.DataString == "DISCONNECT")
                    {
                        bFinish = true;
                    }
                    else
                    {
                        if (OnPacketsRecieved != null)
                            OnPacketsRecieved(this, objArgs);

                        // Handlers run synchronously on this thread, so a reply set in ReplyData
                        // is sent as soon as they return.
                        if (objArgs.ReplyData.Length > 0)
                        {
                            SendReply(objArgs.ReplyData);
                        }
                    }
                }

                if (m_bEndSessions)
                    bFinish = true;

                if (!objClientPacket.m_bConnected)
                    bFinish = true;

                // Pause of 200 ms between packets; the abort flag and connection state are checked
                // first so an ending session does not wait.
                if (!bFinish)
                    Thread.Sleep(200);

            }

            CloseSessionConnection();
        }

        private void CloseSessionConnection()
        {
            if (m_objClient != null)
            {
                TcpServerEx.TCPServerEventArgs objArgs = new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "Disconnect", false, null, true, m_lClientPortNo);
                if (OnDisconnect != null)
                    OnDisconnect(this, objArgs);

                try
                {
                    m_objClient.Close();
                }
                catch { }

                try
                {
                    m_objClient.Dispose();
                }
                catch { }

                m_objClient = null;
            }
        }

        #region "Message Packets"



        /// <summary>
        /// Returns TcpClientEx.Send's result; a failure is also reported on Status with the reply
        /// length in characters.
        /// </summary>
        public bool SendReply(string szData)
        {
            bool bResult = m_objClient.Send(szData);

            if (!bResult)
            {
                if (Status != null)
                    Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "FAILED TO SEND " + szData.Length.ToString() + " Bytes", true, null, true, PortNo));
            }
            return bResult;
        }

        /// <summary>
        /// Uses ConnectedWithPoll, so a peer that closed its side reads as disconnected; a null
        /// client throws inside the try and gives false.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                bool bConnected = false;

                try
                {
                    bConnected = m_objClient.ConnectedWithPoll();
                }
                catch
                {
                    bConnected = false;
                }

                return bConnected;
            }
        }


        /// <summary>
        /// Returns the shared packet object in every case; the caller tells a full packet from a
        /// timeout, abort or disconnect by PacketComplete and m_bConnected.
        /// </summary>
        private ClientPacket GetClientPacket(int iTimeOutSecs, byte iEndMarker, byte iStartMarker)
        {
            // One packet object per session: Reset starts the next packet with any bytes that
            // were read past the end of the last one.
            if (m_objClientPacket == null)
                m_objClientPacket = new ClientPacket(iEndMarker, iStartMarker);
            var objPacket = m_objClientPacket;

            int iAvail = 0;
            var objTimer = new WaitTimer(0);
            long lTotalBytesRead = 0L;
            // A 1025-byte buffer lets one Receive take many bytes, possibly past the end marker.
            byte[] arrBytes = new byte[1025];

            objPacket.Reset();
            // Bytes carried over by Reset may already hold a whole packet, which is returned
            // without touching the socket.
            if (objPacket.PacketComplete)
                return objPacket;
            LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "In GetClientPacket IP: " + ClientIP + " Port: " + PortNo.ToString());


            while (true)
            {
                objPacket.m_bConnected = IsConnected;
                if (!objPacket.m_bConnected)
                {
                    if (Status != null)
                        Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (1)", true, null, true, PortNo));
                    return objPacket;
                }

                objTimer.TimeOutSeconds = iTimeOutSecs;
                // Each pass sets a 10 ms receive timeout on the client; TcpClientEx only passes it
                // to the socket when it changes.
                m_objClient.ReceiveTimeOut = 10;

                iAvail = -1;
                arrBytes.Initialize();

                // Wait For x Seconds To Have Something To Receive
                while (iAvail < 1 && !objTimer.TimerNowDue)
                {
                    iAvail = m_objClient.Available;
                    if (iAvail >= 1)
                    {
                        break;
                    }

                    // Inside the wait the cheaper Connected check is used; the Poll-based
                    // IsConnected runs once per outer pass.
                    objPacket.m_bConnected = m_objClient.Connected;
                    if (!objPacket.m_bConnected)
                    {
                        if (Status != null)
                            Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (2)", true, null, true, PortNo));
                        return objPacket;
                    }

                    Thread.Sleep(10);

                    // The abort flag is checked every 10 ms, so StopServer ends an idle wait
                    // quickly.
                    if (m_bEndSessions)
                    {
                        if (Status != null)
                            Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Any Bytes - End Sessions", true, null, true, PortNo));
                        return objPacket;
                    }
                }

                if (iAvail < 1)
                {
                    if (Status != null)
                        Status(this, new TcpServerEx.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " + lTotalBytesRead.ToString(), true, null, true, PortNo));
                    return objPacket;
                }

                arrBytes.Initialize();

                try
                {
                    iAvail = m_objClient.Receive(ref arrBytes);

                }
                catch
                {
                    iAvail = -1;
                    break;
                }

                // A receive of 0 bytes still passes this test and adds nothing to the packet.
                if (iAvail != -1)
                {
                    LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "GetClientPacket Got " + iAvail.ToString() + " Bytes");
                    lTotalBytesRead += iAvail;
                    objPacket.AddData(arrBytes, iAvail);
                    if (objPacket.PacketComplete)
                    {
                        LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "GetClientPacket Packet Complete");
                        break;
                    }
                    else
                        LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "GetClientPacket NOT Complete");

                }
            }

            return objPacket;
        }

        #endregion
    }
}
