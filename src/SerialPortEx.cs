/*
 * Extends SerialPort with two ways of receiving framed data. The first is a background reader
 * thread started by StartRead, which feeds bytes into a ClientPacket and raises OnPacketsRecieved
 * for each complete packet. The second is a blocking GetPacket call that polls the port and
 * returns a cGetPacketResult. Open must run before StartRead, because the reader loop runs only
 * while the private open flag is set; Open sets that flag and Close clears it. Handlers may set
 * ReplyData to have text written straight back to the port. A static flag shared by every instance
 * can end all reader loops at once.
 */
using System;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;

namespace LanleRen
{
    public class SerialPortEx : System.IO.Ports.SerialPort
    {
        // Declare the Event...
        public event OnPacketsRecievedEventHandler OnPacketsRecieved;
        // Declare the delegate
        public delegate void OnPacketsRecievedEventHandler(object sender, DataEventArgs e);

        /// <summary>
        /// Raised on the reader thread once ReadDataProc leaves its loop, whatever the reason, with
        /// a default ConnectEventArgs.
        /// </summary>
        public event OnDisconnectEventHandler OnDisconnect;
        public delegate void OnDisconnectEventHandler(object sender, ConnectEventArgs e);

        /// <summary>
        /// Raised by Open only after the base port has opened; if base.Open throws it is not
        /// raised.
        /// </summary>
        public event OnConnectEventHandler OnConnect;
        public delegate void OnConnectEventHandler(object sender, SerialPortEx.ConnectEventArgs e);

        private string m_szFromProc;
        private bool m_bDisp;
        private bool m_bOpen;
        /// <summary>
        /// Used only in the log lines written on construction, open, close and dispose.
        /// </summary>
        private long m_lConstructorThreadID;
        private string m_szAppPath;

        private Thread m_objRecieveThread;
        
        /// <summary>
        /// Static, so setting AbortSessions affects the reader loop of every instance, not only
        /// this one.
        /// </summary>
        private static bool m_bEndSessions;
        public byte m_iEndMarker;
        public byte m_iStartMarker;

        public SerialPortEx(String szFromProc, String szAppPath)
            : base()
        {
            m_szAppPath = szAppPath;
            m_lConstructorThreadID = Thread.CurrentThread.ManagedThreadId;
            m_szFromProc = szFromProc;
            LogType.Log(szAppPath, LogType.eLogType.eLanleRen, "New SerialPort: " + szFromProc + " ID: " + m_lConstructorThreadID);
        }
        
        #region "Serial Port Stop/Start"
        /// <summary>
        /// The markers are stored before the thread starts so the ClientPacket built in
        /// ReadDataProc sees them. Call this after Open: if the open flag is still false, the loop
        /// body never runs and OnDisconnect fires at once. Each call starts another thread.
        /// </summary>
        public void StartRead(byte iStartMarker, byte iEndMarker)
        {
            // Start Reading for input on the serial port
            m_iEndMarker = iEndMarker;
            m_iStartMarker = iStartMarker;

            m_objRecieveThread = new Thread(ReadDataProc);
            m_objRecieveThread.IsBackground = true;
            m_objRecieveThread.Start();
        }

        private void ReadDataProc()
        {
            // Read the serial port looking for data.
            // While this loop is running, the main thread can carry on doing whatever it likes.

            byte[] arrBytes = new byte[1];
            int lBytesRead = 0;
            ClientPacket objClientPacket = new ClientPacket(m_iEndMarker, m_iStartMarker);
            bool bError = false;
            // This reader thread's id goes into every DataEventArgs; handlers run on this thread,
            // not on the thread that called StartRead.
            long lThreadID = Thread.CurrentThread.ManagedThreadId;

            while (m_bOpen)
            {
                lBytesRead = 0;
                arrBytes.Initialize();
                try
                {
                    // The buffer holds one byte, so each pass feeds at most one byte to the
                    // packet. Any read exception, including a read timeout, becomes -1 and that
                    // pass adds nothing.
                    lBytesRead = Read(arrBytes, 0, arrBytes.Length);
                }
                catch (Exception) { lBytesRead = -1; }

                if (lBytesRead > 0)
                {
                    // Any data that comes in can be built into a packet
                    objClientPacket.AddData(arrBytes, lBytesRead);
                    if (objClientPacket.PacketComplete)
                    {
                        DataEventArgs objEventArgs = new DataEventArgs(lThreadID, objClientPacket.DataString, false, objClientPacket.m_arrBytes);

                        if (objClientPacket.DataString == "DISCONNECT")
                            bError = true; // This is the event sent by a socket when it has disconnected
                        else
                        {
                            OnPacketsRecieved?.Invoke(this, objEventArgs);
                            // A handler that filled ReplyData has it sent back before the packet
                            // is reset. SendReply's result is ignored, so a failed write does not
                            // stop the loop.
                            if (objEventArgs.ReplyData.Length > 0)
                                this.SendReply(objEventArgs.ReplyData);
                        }
                        // Clears the assembled packet so the next byte read starts a new one.
                        objClientPacket.Reset();
                    }
                }

                //Allow the loop to exit if this server has shut down
                if (m_bEndSessions) bError = true;
                // When ClientPacket reports the link as no longer connected, the loop ends the
                // same way as after a DISCONNECT packet.
                if (!objClientPacket.m_bConnected) bError = true;

                if (bError)
                    break;
            }

            // Reached on every exit path: the open flag cleared, a DISCONNECT packet,
            // AbortSessions set, or the packet reporting lost connection.
            ConnectEventArgs objDisconnectArgs = new ConnectEventArgs();
            OnDisconnect?.Invoke(this, objDisconnectArgs);
        }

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

        /// <summary>
        /// Encoding.Default is the system code page on .NET Framework and UTF-8 on .NET Core, so
        /// non-ASCII replies can encode to different bytes between runtimes.
        /// </summary>
        private byte[] ConvertStringToByteArray(String stringToConvert)
        {
            return Encoding.Default.GetBytes(stringToConvert);
        }

        /// <summary>
        /// Returns false instead of throwing when the write fails, for example on a closed port or
        /// a write timeout.
        /// </summary>
        public bool SendReply(string szData)
        {
            byte[] arrBytesToSend = ConvertStringToByteArray(szData);

            try
            {
                Write(arrBytesToSend, 0, arrBytesToSend.Length);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    
        /// <summary>
        /// Grows arrMain by lBytesToAdd and copies that many bytes from the start of arrToAdd onto
        /// its end. A null arrMain becomes a new array of exactly that size. Example: a 3-byte
        /// arrMain plus 2 bytes becomes 5 bytes, with the new bytes at index 3 and 4. The long
        /// count is cast to int, so sizes beyond int range fail.
        /// </summary>
        public static void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
        {
            long lMainCurrentLength = 0;
            if (arrMain != null)
            {
                lMainCurrentLength = arrMain.Length;
                Array.Resize(ref arrMain, (int)(lMainCurrentLength + lBytesToAdd));
            }
            else
                arrMain = new byte[(int)lBytesToAdd];

            Array.Copy(arrToAdd, 0, arrMain, lMainCurrentLength, lBytesToAdd);
        }
        /// <summary>
        /// Hides SerialPort.Close rather than overriding it, so it runs only when called through a
        /// SerialPortEx reference; a call through a SerialPort reference skips both the flag and
        /// the log.
        /// </summary>
        public new void Close()
        {
            // Logs only while the flag is set, so repeated Close calls write a single entry.
            if (m_bOpen)
            {
                LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "SerialPort Close: " + m_szFromProc + " ID: " + m_lConstructorThreadID);
            }
            // Cleared before the base close so the reader loop sees the flag once its pending Read
            // fails, or under Mono once another byte arrives; the reader thread is a background one.
            m_bOpen = false;
            base.Close();
        }

        #endregion

        /// <summary>
        /// Returns 0 instead of throwing when the port is closed or BytesToRead fails.
        /// </summary>
        public int Available
        {
            get
            {
                int iAvailable = 0;
                if (IsOpen)
                {
                    try
                    {
                        iAvailable = BytesToRead;
                    }
                    catch (Exception) { iAvailable = 0; }
                }
                return iAvailable;
            }
        }

        /// <summary>
        /// Reads up to bytes.Length bytes into bytes and returns the count read, or -1 for any
        /// exception, including the read timeout GetPacket sets.
        /// </summary>
        public int Receive(ref byte[] bytes)
        {
            try
            {
                return Read(bytes, 0, bytes.Length);
            }
            catch(Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// Blocks the caller until a complete packet arrives, the timer falls due, or the port
        /// closes. Errors come back in the result with m_szError set to Disconnected or TimeOut,
        /// not as exceptions. Completion follows cGetPacketResult.PacketComplete, and the marker
        /// arguments are only stored on the result.
        /// </summary>
        public cGetPacketResult GetPacket(int iTimeOutSecs, byte iStartMarker, byte iEndMarker)
        {
            cGetPacketResult objResult = new cGetPacketResult(iStartMarker, iEndMarker);

            int lBytesAvailable = 0;
            WaitTimer objTimer = new WaitTimer(0);
            long lTotalBytesRead = 0;

            // Each read takes up to 1025 bytes. Earlier chunks are already copied into the result,
            // so the buffer can be reused on every pass.
            byte[] arrBytes = new byte[1025];
            objResult.m_szData = string.Empty;

            while (true)
            {
                if (IsOpen == false)
                {
                    objResult.m_bError = true;
                    objResult.m_szError = "Disconnected";
                    return objResult;
                }
                // TimeOutSeconds is assigned again before each wait for data, not once for the
                // whole packet.
                objTimer.TimeOutSeconds = iTimeOutSecs;
                arrBytes.Initialize();
                lBytesAvailable = -1;
                // This 10 ms ReadTimeout is a port property, so it stays in effect after GetPacket
                // returns, including for a reader thread on the same port.
                ReadTimeout = 10;

                // Polls every 10 ms until a byte is waiting, the timer is due, or the port closes.
                while (lBytesAvailable < 1 && !objTimer.TimerNowDue)
                {
                    lBytesAvailable = this.Available;
                    if (lBytesAvailable >= 1)
                        break;

                    if (IsOpen == false)
                    {
                        objResult.m_bError = true;
                        objResult.m_szError = "Disconnected";
                        return objResult;
                    }
                    else
                        Thread.Sleep(10);
                }

                // Only reached with nothing waiting once the timer fell due, so this case is
                // reported as a timeout.
                if (lBytesAvailable < 1)
                {
                    objResult.m_bError = true;
                    objResult.m_szError = "TimeOut";
                    return objResult;
                }

                arrBytes.Initialize();
                try
                {
                    lBytesAvailable = this.Receive(ref arrBytes);
                }
                catch (Exception) 
                {
                    lBytesAvailable = -1;
                    objResult.m_bError = true;
                    objResult.m_szError = "TimeOut";
                    break;
                }
                // A -1 from Receive adds nothing, and the outer loop waits again with
                // TimeOutSeconds set afresh.
                if (lBytesAvailable != -1)
                {
                    lTotalBytesRead += lBytesAvailable;
                    objResult.AddData(arrBytes, lBytesAvailable);

                    if (objResult.PacketComplete)
                        break;
                }
            }

            return objResult;
        }
        
        /// <summary>
        /// Accumulates the bytes of one reply across reads. A packet counts as complete when its
        /// last byte is a line feed (0x0A); the stored start and end markers play no part in that
        /// test.
        /// </summary>
        public class cGetPacketResult
        {
            public bool m_bError;
            public string m_szData;
            private byte[] m_arrBytes;
            private byte m_iStartMarker;
            private byte m_iEndMarker;
            public string m_szError = string.Empty;

            public cGetPacketResult(byte iStartMarker, byte iEndMarker)
            {
                m_iStartMarker = iStartMarker;
                m_iEndMarker = iEndMarker;
            }

            /// <summary>
            /// iField is 1-based: with Data holding A, EOT, B, field 2 gives B. Field 0, or any
            /// field past the last one, gives an empty string.
            /// </summary>
            public String ReplyString(int iField)
            {
                // Get a field from the reply, fields are separated by <EOT>

                string szData = string.Empty;
                string[] arrFields;

                arrFields = Data.Split((char)InstanceBase.EOT);

                try
                {
                    szData = arrFields[iField - 1];
                }
                catch (Exception)
                {
                    szData = string.Empty;
                }
                return szData;
            }

            /// <summary>
            /// Converts the field text with the Visual Basic conversion rules; an empty, missing or
            /// non-numeric field returns 0.
            /// </summary>
            public double ReplyDouble(int iField)
            {
                // Get a numeric field from the reply, fields are separated by <EOT>

                double dData = 0;
                try
                {
                    dData = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(ReplyString(iField));
                }
                catch (Exception)
                {
                    dData = 0.0;
                }

                return dData;
            }

            /// <summary>
            /// Stays empty until PacketComplete has been read while the last byte is a line feed,
            /// because only that getter fills m_szData.
            /// </summary>
            public string Data
            {
                get
                {
                    if (m_szData != null)
                        return m_szData;
                    else
                        return string.Empty;
                }
            }

            public void AddData(byte[] arrBytes, int lBytesToAdd)
            {
                //Add the bytes to the array to keep our memory between packets for this active session
                AddToArray(arrBytes, ref m_arrBytes, lBytesToAdd);
            }

            /// <summary>
            /// This getter has side effects. It clears m_szData on every read and, when the buffer
            /// ends in 0x0A, rebuilds it from every byte except that last one: bytes O, K, 0x0A
            /// give OK. No byte other than the final line feed is removed.
            /// </summary>
            public bool PacketComplete
            {
                get
                {
                    int i;
                    m_szData = string.Empty;
                    if (m_arrBytes != null && m_arrBytes.Length != 0 && m_arrBytes[m_arrBytes.Length - 1] == '\x0A')
                    {
                        for (i = 0; i <= m_arrBytes.Length - 2; i++)
                        {
                            m_szData += Microsoft.VisualBasic.Strings.Chr(m_arrBytes[i]);
                        }
                        return true;
                    }
                    else
                        return false;
                }
            }

            private void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
            {
                long lMainCurrentLength = 0;
                if (arrMain != null)
                {
                    lMainCurrentLength = arrMain.Length;
                    Array.Resize(ref arrMain, (int)(lMainCurrentLength + lBytesToAdd));
                }
                else
                    arrMain = new byte[(int)lBytesToAdd];

                Array.Copy(arrToAdd, 0, arrMain, lMainCurrentLength, lBytesToAdd);
            }
        }

        /// <summary>
        /// Hides SerialPort.Open. The flag is set only after base.Open succeeds, so a failed open
        /// leaves the reader loop disabled and raises no OnConnect.
        /// </summary>
        public new void Open()
        {
            base.Open();
            m_bOpen = true;

            ConnectEventArgs objEventArgs = new ConnectEventArgs();
            OnConnect?.Invoke(this, objEventArgs);

            LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "SerialPort Open: " + m_szFromProc + " ID: " + m_lConstructorThreadID);
        }

        /// <summary>
        /// Writes a log entry on every call, whatever the value of disposing, before handing off to
        /// the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, "Dispose SerialPort: " + m_szFromProc + " ID: " + m_lConstructorThreadID);
            
            base.Dispose(disposing);
            m_bDisp = true;
        }
        
        /// <summary>
        /// OnConnect and OnDisconnect each pass a freshly constructed instance, so PortNo and
        /// WasConnected hold their defaults (0 and false) when raised by this class.
        /// </summary>
        public class ConnectEventArgs : EventArgs
        {
            private bool m_bWasConnected;
            private long m_lPortno;

            public long PortNo
            {
                get
                {
                    return m_lPortno;
                }
                set
                {
                    m_lPortno = value;
                }
            }

            public bool WasConnected
            {
                get
                {
                    return m_bWasConnected;
                }
                set
                {
                    m_bWasConnected = value;
                }
            }
            
            public ConnectEventArgs()
                : base() { }
        }

        /// <summary>
        /// Carries one completed packet to OnPacketsRecieved and back. The handler reads Message
        /// and BytesRecieved and may set ReplyData, which ReadDataProc sends when it is not empty.
        /// </summary>
        public class DataEventArgs : EventArgs
        {
            public byte[] m_arrBytesRecieved;
            private string m_szReplyData = string.Empty;
            private string m_szMessage = string.Empty;
            private long m_lThreadID;
            private bool m_bError;
            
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
            /// A null assignment reads back as empty, so setting null means no reply is sent.
            /// </summary>
            public String ReplyData
            {
                get
                {
                    if (m_szReplyData == null)
                        return string.Empty;
                    else
                        return m_szReplyData;
                }
                set
                {
                    m_szReplyData = value;
                }
            }

            public string Message
            {
                get
                {
                    return m_szMessage;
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

            public DataEventArgs(long lThreadID, String szMessage, bool bError, byte[] arrBytesRecieved)
                : base()
            {
                m_lThreadID = lThreadID;
                m_szMessage = szMessage;
                m_bError = bError;
                m_arrBytesRecieved = arrBytesRecieved;
            }
        }
    }
}
