/*
 * Runs a point-of-sale link over a serial port or a TCP server, chosen by the instance settings,
 * and keeps it open with a watchdog thread. Init first drops any earlier link, opens the
 * configured one and starts TimerProc. Once a second, TimerProc reopens the link if it finds it
 * closed, until CloseInstance clears IsRunning, waits for the thread to end and disconnects. The
 * nested PosLinkMessage handles the traffic. DecodeMessage wraps DecodeXML, which copies the
 * children of each RoomData element into typed fields. SendString builds replies by wrapping
 * queued command items in a RoomDataResponse element framed by STX and EOT. IsRunning is the state
 * the caller's thread and the watchdog share: Init and CloseInstance write it and the loop reads
 * it.
 */
using System;
using System.Collections;
using System.Text;
using System.Threading;
using System.Net.Sockets;
using System.Xml;
using System.IO.Ports;

namespace LanleRen
{
    /// <summary>
    /// Owns one link and at most one watchdog thread at a time. Init must run before the thread
    /// exists, and CloseInstance ends both.
    /// </summary>
    public class PosLinkInstance : InstanceBase
	{
		
		#region Members

		/// <summary>
		/// Watchdog thread running TimerProc. It is null until the first Init that opens serial or
		/// TCP, and CloseInstance sets it back to null once the thread has ended.
		/// </summary>
		Thread m_objThread = null;

        /// <summary>
        /// Settings from the most recent Init. TimerProc reads the comms type from here on every
        /// pass, so a later Init that changes it also changes what the running thread checks.
        /// </summary>
        Settings.InstanceSetting m_objSetting;        

        #endregion        

        #region Methods
        
        /// <summary>
        /// Returns the outcome of the first attempt to open the configured link, or an error result
        /// for an unsupported comms type. Calling it again on a live instance disconnects first,
        /// then reopens with the new settings and reuses the watchdog thread if m_objThread is
        /// still set.
        /// </summary>
        public override Result Init(Settings.InstanceSetting objSetting, string szAppPath)
		{
            // The base is initialised before anything else; its return value is not used, because
            // the result comes from the open below.
            base.Init(objSetting, szAppPath);

            Result objResult = null;
            m_objSetting = objSetting;

            // Set only from the comms type, not from whether the open succeeded. A failed serial
            // or TCP open therefore still gets a watchdog, which keeps retrying it.
            bool bStartThread = false;

            // first disconnect from any previous connection
            Disconnect();
            
            // start the comms based on the current settings
            switch (objSetting.m_eCommsType)
            {
                // Both supported types open their link here and request the watchdog; any other
                // value of m_eCommsType gets an error result and leaves the thread off.
                case Settings.eCommsType.eSerial:
                    objResult = OpenSerialPort();
                    bStartThread = true;
                    break;
                case Settings.eCommsType.eTCPIP:
                    objResult = OpenTCPServer();
                    bStartThread = true;
                    break;
                // The error result is built here because nothing was opened, so objResult is never
                // null when it is checked below.
                default:
                    objResult = new Result();
                    objResult.m_bError = true;
                    objResult.m_szError = "Comms Not Supported";
                    break;
            }

            // disconnect if error
            if (objResult.m_bError)
            {
                // Releases whatever a failed open left half set up, so the watchdog started below
                // retries from a disconnected state.
                Disconnect();
            }

            // only start the thread if no error
            if (bStartThread)
            {
                // Set before the thread starts; otherwise TimerProc could read false on entry and
                // leave its loop at once.
                IsRunning = true;

                // start thread if not started
                if (m_objThread == null)
                {
                    // Only the first Init, or the first after CloseInstance, creates a thread;
                    // while m_objThread is set, a new Init just reuses the existing one.
                    m_objThread = new Thread(this.TimerProc);
                    m_objThread.Start();
                }
                
            }
            else
            {
                // An unsupported type clears IsRunning, so a watchdog left from an earlier Init
                // leaves its loop at its next check.
                IsRunning = false;
            }

            // Later reconnects done by the watchdog are not reported to the caller; only this
            // first attempt is.
            return objResult;
        }

        /// <summary>
        /// Watchdog loop that reopens the configured link whenever it is found closed. When a
        /// reopen fails it disconnects again, so the next pass starts clean. It ends only when
        /// IsRunning turns false, which can take up to one second to notice.
        /// </summary>
        private void TimerProc()
		{
            // IsRunning is written by Init and CloseInstance on the caller's thread and read here
            // at the top of each pass.
            while (IsRunning)
            {
                // check the servers are still running see if we need to re-start them
                switch (m_objSetting.m_eCommsType)
                {
                    case Settings.eCommsType.eSerial:
                        // The port state is polled rather than waited on, so a dropped port is
                        // noticed within about one second.
                        if (!this.SerialPortOpen)
                        {
                            // The retry runs on the watchdog thread, and its Result is only
                            // checked for an error; the message in it goes nowhere.
                            Result objResult = OpenSerialPort();
                            if (objResult.m_bError)
                            {
                                Disconnect();
                            }
                        }
                        break;
                    case Settings.eCommsType.eTCPIP:
                        // Same pattern for the TCP server: restart it when it is not running, and
                        // disconnect if the restart reports an error.
                        if (!TcpServerRunning)
                        {
                            Result objResult = OpenTCPServer();
                            if (objResult.m_bError)
                            {
                                Disconnect();
                            }
                        }
                        break;
                    // Other types do nothing here; Init clears IsRunning for them, so the loop
                    // stops at its next check.
                    default:
                        break;
                }
                
                // One second between checks; this sets both the reconnect delay and how long
                // CloseInstance may wait for the loop to end.
                Thread.Sleep(1000);
            }
            
		}

        #region message decoding
        /// <summary>
        /// Method which decodes a data string
        /// </summary>
        public static PosLinkMessage DecodeMessage(string szData)
        {
            // Always returns a message object, never null. If the text cannot be loaded as XML, no
            // field is filled and all keep their defaults.
            PosLinkMessage objPosLinkMessage = new PosLinkMessage();
            PosLinkMessage.DecodeResult result = objPosLinkMessage.DecodeXML(szData);
            // The parse outcome is copied onto the message, so a caller only needs to check
            // DecodeError on the returned object.
            if (result.IsError)
            {
                objPosLinkMessage.DecodeError = true;
                objPosLinkMessage.DecodeErrorMessage = result.ErrorMessage;
            }
            return objPosLinkMessage;
        }

        #endregion

        /// <summary>
        /// Blocks the calling thread until the watchdog exits, which can take up to one pass of
        /// TimerProc's one-second sleep. With no thread started, the wait is skipped and only the
        /// disconnect and base cleanup run.
        /// </summary>
        public override void CloseInstance()
        {
            // Set running to false to stop the timer handler
            this.IsRunning = false;

            // stop the server
            if (m_objThread != null)
            {
                // Waits until the loop has exited, so it cannot reopen the link after the
                // Disconnect below. A later Init then starts a new thread.
                while (m_objThread.IsAlive)
                {
                    // Polls every 100 ms until the thread reports it is no longer alive.
                    Thread.Sleep(100);
                }
                m_objThread = null;
            }

            // Closes the link once the watchdog has stopped.
            Disconnect();

            // Base cleanup runs last, after the link has been closed.
            base.CloseInstance();
        }

        #endregion

        /// <summary>
        /// One request or reply. DecodeXML fills the public fields from a received RoomData
        /// document, and AddCommand, AddElementCommand and SendString build an outgoing
        /// RoomDataResponse. Several string properties cut their stored text to a fixed length only
        /// when read.
        /// </summary>
        public class PosLinkMessage
        {
            /// <summary>
            /// Control byte values that are cast to char to frame strings; SendString puts STX
            /// before the XML and EOT after it.
            /// </summary>
            public enum ASCII : byte
            {
                SOH = 0X01,
                STX = 0X02,
                ETX = 0X03,
                EOT = 0X04,
                ENQ = 0X05,
                ACK = 0X06,
                CR = 0X0D,
                DC1 = 0X11,
                NAK = 0X15,
                FS = 0x7C
            };

            /// <summary>
            /// Class which holds a post data
            /// </summary>
            private sealed class CommandItem
            {
                /// <summary>
                /// One queued output item: either a field name with text to escape, or a ready-made
                /// XML fragment. Each constructor sets only one of the two, and the other stays
                /// empty.
                /// </summary>
                public string m_szData = string.Empty;
                public string m_szXMLField = string.Empty;
                public string m_szXMLRawData = string.Empty;

                /// <summary>
                /// Element form: SendString writes this as &lt;szXMLField&gt;escaped
                /// szData&lt;/szXMLField&gt;.
                /// </summary>
                public CommandItem(string szData, string szXMLField)
                {
                    m_szData = szData;
                    m_szXMLField = szXMLField;
                }

                /// <summary>
                /// Raw form: SendString appends szRawData exactly as given, with no escaping, so
                /// the text must already be well-formed XML.
                /// </summary>
                public CommandItem(string szRawData)
                {
                    m_szXMLRawData = szRawData;
                }
            }

            #region Members

            /// <summary>
            /// m_szGUID and m_szCommand are filled by DecodeXML and written into each reply by
            /// SendString, so a decoded request carries them into its response.
            /// </summary>
            public string m_szCommand { get; set; } = string.Empty;
            public string m_szGUID { get; set; } = string.Empty;
            public string m_szDate { get; set; } = string.Empty;
            public string m_szTime { get; set; } = string.Empty;
            public string m_szSiteID { get; set; } = string.Empty;
            /// <summary>
            /// The private backing fields are filled directly by DecodeXML with the full text; the
            /// properties below shorten the text only when it is read.
            /// </summary>
            private string m_szWorkstationId = string.Empty;
            private string m_szWaiterID = string.Empty;
            public string Location { get; set; } = string.Empty;
            private string m_szRoomNo = string.Empty;
            public string LastName { get; set; } = string.Empty;
            public string PaymentMethod { get; set; } = string.Empty;
            /// <summary>
            /// Slots 1 to 16 are filled from subtotal1 to subtotal16, and likewise for the
            /// discount, tax and service charge tags. Slot 0 is never written by DecodeXML and
            /// stays 0.
            /// </summary>
            public double[] SubTotal { get; set; } = new double[17];
            public double[] ServiceCharge { get; set; } = new double[17];
            public double[] Discounts { get; set; } = new double[17];
            public double[] Tax { get; set; } = new double[17];

            /// <summary>
            /// Set only by DecodeMessage after a failed parse; it stays empty otherwise.
            /// </summary>
            public string DecodeErrorMessage { get; set; } = string.Empty;
            /// <summary>
            /// Holds CommandItem objects in the order they were added, and SendString writes them
            /// in that order.
            /// </summary>
            public ArrayList Commands { get; set; } = new ArrayList();

            /// <summary>
            /// Filled from the sequencenumber tag.
            /// </summary>
            public int PostNumber { get; set; }
            public bool GotReplyData { get; set; }
            public bool NonRoomTrans { get; set; }
            public long ReservationId { get; set; }
            public long ProfileId { get; set; }
            public int MatchfromPostList { get; set; }
            public int PosLocation { get; set; }
            public long SeatingArea { get; set; }
            public long HotelID { get; set; }
            public long RevenueCenter { get; set; }
            public int MaximumReturnedMatches { get; set; }
            public int RequestType { get; set; }
            public double TotalAmount { get; set; }
            public int Covers { get; set; }
            /// <summary>
            /// Filled from the servingtime tag.
            /// </summary>
            public int ServiceTime { get; set; }
            public bool CreditlimitOverride { get; set; }
            public long CheckNumber { get; set; }
            public int PosTimeOut { get; set; }

            public double Tip { get; set; }
            /// <summary>
            /// Counts read from the maxdiscount, maxservice, maxtax and maxsubtotal tags; nothing
            /// here checks them against the 16 filled array slots.
            /// </summary>
            public int MaxDisc { get; set; }
            public int MaxService { get; set; }
            public int MaxTax { get; set; }
            public int MaxSub { get; set; }

            /// <summary>
            /// Set by DecodeMessage, not by DecodeXML, so it stays false when DecodeXML is called
            /// directly.
            /// </summary>
            public bool DecodeError { get; set; }
            #endregion

            #region Properties
          

            /// <summary>
            /// Read-only view of m_szSiteID, cut to at most 5 characters, and a null value reads as
            /// empty. Example: "ABCDEFG" reads as "ABCDE".
            /// </summary>
            public string SiteID
            {
                get
                {
                    if (m_szSiteID == null)
                    {
                        return string.Empty;
                    }
                    else
                    {
                        if (m_szSiteID.Length > 5)
                        {
                            // Mid is 1-based, so a start of 1 with a length of 5 takes the first
                            // five characters.
                            return Microsoft.VisualBasic.Strings.Mid(m_szSiteID, 1, 5);
                        }
                        else
                        {
                            return m_szSiteID;
                        }
                    }
                }
            }

            /// <summary>
            /// Same rule with a 16-character limit. The setter stores the full value, so the cut
            /// happens on every read.
            /// </summary>
            public string WaiterID
            {
                get
                {
                    return m_szWaiterID == null ? string.Empty : (m_szWaiterID.Length <= 16 ? m_szWaiterID : Microsoft.VisualBasic.Strings.Mid(m_szWaiterID, 1, 16));
                }
                set
                {
                    m_szWaiterID = value;
                }
            }

            private string m_szInquiryInformation = string.Empty;
            public string InquiryInformation
            {
                get
                {
                    // Only null is mapped to empty; no length limit applies to this value.
                    return m_szInquiryInformation == null ? string.Empty : m_szInquiryInformation;
                }
                set
                {
                    m_szInquiryInformation = value;
                }
            }

            /// <summary>
            /// 10-character limit: "12345678901" is stored whole but reads as "1234567890".
            /// </summary>
            public string RoomNo
            {
                get
                {

                    if (m_szRoomNo == null)
                    {
                        return string.Empty;
                    }
                    else
                    {
                        if (m_szRoomNo.Length > 10)
                        {
                            return Microsoft.VisualBasic.Strings.Mid(m_szRoomNo, 1, 10);
                        }
                        else
                        {
                            return m_szRoomNo;
                        }
                    }
                }
                set
                {
                    m_szRoomNo = value;
                }
            }

            /// <summary>
            /// 16-character limit on read. DecodeXML goes through this setter, which keeps the full
            /// text.
            /// </summary>
            public string WorkstationId
            {
                get
                {
                    if (m_szWorkstationId == null)
                    {
                        return string.Empty;
                    }
                    else
                    {
                        if (m_szWorkstationId.Length > 16)
                        {
                            return Microsoft.VisualBasic.Strings.Mid(m_szWorkstationId, 1, 16);
                        }
                        else
                        {
                            return m_szWorkstationId;
                        }
                    }
                }
                set
                {
                    m_szWorkstationId = value;
                }
            }
            #endregion

            #region Methods

            /// <summary>
            /// Method which encapsulates the required data
            /// struct into an xml message format.
            /// </summary>
            
            public void AddCommand(string szData, string szXMLField)
            {
                // Queues an element item; a null or empty szXMLField makes SendString skip it
                // entirely.
                CommandItem objCommand = new CommandItem(szData, szXMLField);
                this.Commands.Add(objCommand);                
            }

            public void AddElementCommand(string szData)
            {

                // Queues a raw fragment; an empty fragment produces no output.
                CommandItem objCommand = new CommandItem(szData);
                this.Commands.Add(objCommand);

            }
            
            /// <summary>
            /// Builds the reply frame from the queue. Each call appends a Guid item and a Command
            /// item to Commands, after anything already queued, before writing the XML.
            /// </summary>
            public string SendString()
            {


                this.AddCommand(m_szGUID, "Guid");
                this.AddCommand(m_szCommand, "Command");
                

                StringBuilder objXMLString = new StringBuilder("");
                objXMLString.Append("<RoomDataResponse>");
                // Example: with nothing queued, GUID "g1" and command "C", the result is STX +
                // <RoomDataResponse><Guid>g1</Guid><Command>C</Command></RoomDataResponse> + EOT.
                foreach (CommandItem objCommand in this.Commands)
                {


                    // An item with a field name becomes an element, and an item with raw data
                    // becomes its fragment; since each constructor fills only one, each item
                    // yields one or the other.
                    if (objCommand.m_szXMLField != null && objCommand.m_szXMLField.Length > 0)
                    {
                        // SecurityElement.Escape replaces ampersands, angle brackets, quotes and
                        // apostrophes in the value; the tag name itself is written unescaped.
                        objXMLString.Append("<" + objCommand.m_szXMLField + ">" + System.Security.SecurityElement.Escape(objCommand.m_szData) + "</" + objCommand.m_szXMLField + ">");
                    }

                    if (objCommand.m_szXMLRawData != null && objCommand.m_szXMLRawData.Length > 0)
                    {
                        // Raw fragments go in verbatim, so their markup becomes part of the reply.
                        objXMLString.Append(objCommand.m_szXMLRawData);
                    }

                }

                objXMLString.Append("</RoomDataResponse>");



                // The XML text is placed between a leading STX character and a trailing EOT
                // character.
                return (char)PosLinkMessage.ASCII.STX + objXMLString.ToString() + (char)PosLinkMessage.ASCII.EOT;
  
            }



            /// <summary>
            /// Outcome of DecodeXML; IsError is set only when the text could not be loaded as XML.
            /// </summary>
            public class DecodeResult
            {
                public bool IsError { get; set; }
                public string ErrorMessage { get; set; } = string.Empty;
            }


            #region DecodeXML

            /// <summary>
            /// Method which decodes a data string into the current struct
            /// This is specific to the data string which is
            /// the second part of a PosLink ENQ command string.
            /// </summary>
            public DecodeResult DecodeXML(string szData)
            {
                // Fills this message's fields from the text without clearing earlier values.
                // Decoding into an object that was used before keeps any field the new text lacks.
                DecodeResult result = new DecodeResult();

                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                try
                {
                    // the data stream is just the PosLink data
                    xmlDoc.LoadXml(szData);
                }
                catch (Exception objException)
                {
                    
                    // Setting the document to null tells the code below to skip parsing; the
                    // result returns with the load error and every field unchanged.
                    xmlDoc = null;

                    result.IsError = true;
                    result.ErrorMessage = "XML ERROR: " + objException.Message;
                }

                if (xmlDoc != null)
                {
                    // Finds RoomData elements at any depth and reads the direct children of each
                    // one. When there are several, later ones overwrite values from earlier ones.
                    XmlNodeList objNodeList = xmlDoc.GetElementsByTagName("RoomData");

                    if (objNodeList != null)
                    {
                        foreach (System.Xml.XmlNode objXMLNode in objNodeList)
                        {
                            // Empty RoomData elements are passed over.
                            if (objXMLNode.HasChildNodes)
                            {
                                // Only direct children are matched, and InnerText joins all text
                                // inside each one, so a nested element adds its text to the value.
                                // Text and comment nodes have names such as #text that match no
                                // case, and unknown tag names are ignored the same way.
                                foreach (System.Xml.XmlNode objChildNode in objXMLNode.ChildNodes)
                                {
                                    // The case labels below are all lower-case ASCII, so the
                                    // invariant culture lowers the tag names.
                                    switch (objChildNode.Name.ToLowerInvariant())
                                    {
                                        case "seatingarea":
                                            this.SeatingArea = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        case "inquiryinformation":
                                            // Written to the backing field, bypassing the setter,
                                            // as several cases below also do.
                                            m_szInquiryInformation = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "matchfrompostlist":
                                            this.MatchfromPostList = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "poslocation":
                                            this.PosLocation = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "nonroomtrans":
                                            this.NonRoomTrans = Utilities.StringToBool(objChildNode.InnerText);
                                            break;
                                        case "lastname":
                                                this.LastName = Utilities.StringtoString(objChildNode.InnerText);
                                                break;
                                        case "profileid":
                                            this.ProfileId = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        case "reservationid":
                                            this.ReservationId = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        case "creditlimitoverride":
                                            this.CreditlimitOverride = Utilities.StringToBool(objChildNode.InnerText);
                                            break;
                                        case "servingtime":
                                            this.ServiceTime = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                            // extracted from the xml envelope
                                        case "guid":
                                            // GUID, command, date and time are stored here;
                                            // SendString sends the GUID and command back.
                                            m_szGUID = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "command":
                                            m_szCommand = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "date":
                                            m_szDate = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "time":
                                            m_szTime = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        // Site, waiter and room values go straight to their
                                        // backing fields at full length; their properties truncate
                                        // only on read.
                                        case "siteid":
                                            m_szSiteID = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "workstationid":
                                            this.WorkstationId = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "waiterid":
                                            m_szWaiterID = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "location":
                                            this.Location = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "roomnumber":
                                            m_szRoomNo = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        // The sequencenumber tag fills PostNumber.
                                        case "sequencenumber":
                                            this.PostNumber = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "requesttype":
                                            this.RequestType = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "hotelid":
                                            this.HotelID = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        case "maximumreturnedmatches":
                                            this.MaximumReturnedMatches = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "paymentmethod":
                                            this.PaymentMethod = Utilities.StringtoString(objChildNode.InnerText);
                                            break;
                                        case "revenuecenter":
                                            this.RevenueCenter = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        // Tag numbers map directly to array indexes, from
                                        // subtotal1 to SubTotal[1] up to subtotal16 to
                                        // SubTotal[16]. A tag such as subtotal17 matches no case
                                        // and is dropped, so the 17-slot arrays are never overrun.
                                        case "subtotal1":
                                            this.SubTotal[1] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal2":
                                            this.SubTotal[2] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal3":
                                            this.SubTotal[3] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal4":
                                            this.SubTotal[4] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal5":
                                            this.SubTotal[5] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal6":
                                            this.SubTotal[6] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal7":
                                            this.SubTotal[7] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal8":
                                            this.SubTotal[8] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal9":
                                            this.SubTotal[9] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal10":
                                            this.SubTotal[10] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal11":
                                            this.SubTotal[11] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal12":
                                            this.SubTotal[12] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal13":
                                            this.SubTotal[13] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal14":
                                            this.SubTotal[14] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal15":
                                            this.SubTotal[15] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "subtotal16":
                                            this.SubTotal[16] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        // The subtotal count is stored separately and does not
                                        // limit which slots above are filled.
                                        case "maxsubtotal":
                                            this.MaxSub = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        // Discounts follow the same 1 to 16 index mapping.
                                        case "discount1":
                                            this.Discounts[1] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount2":
                                            this.Discounts[2] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount3":
                                            this.Discounts[3] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount4":
                                            this.Discounts[4] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount5":
                                            this.Discounts[5] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount6":
                                            this.Discounts[6] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount7":
                                            this.Discounts[7] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount8":
                                            this.Discounts[8] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount9":
                                            this.Discounts[9] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount10":
                                            this.Discounts[10] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount11":
                                            this.Discounts[11] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount12":
                                            this.Discounts[12] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount13":
                                            this.Discounts[13] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount14":
                                            this.Discounts[14] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount15":
                                            this.Discounts[15] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "discount16":
                                            this.Discounts[16] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "maxdiscount":
                                            this.MaxDisc = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        // Tax slots 1 to 16, followed by the maxtax count.
                                        case "tax1":
                                            this.Tax[1] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax2":
                                            this.Tax[2] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax3":
                                            this.Tax[3] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax4":
                                            this.Tax[4] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax5":
                                            this.Tax[5] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax6":
                                            this.Tax[6] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax7":
                                            this.Tax[7] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax8":
                                            this.Tax[8] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax9":
                                            this.Tax[9] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax10":
                                            this.Tax[10] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax11":
                                            this.Tax[11] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax12":
                                            this.Tax[12] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax13":
                                            this.Tax[13] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax14":
                                            this.Tax[14] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax15":
                                            this.Tax[15] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "tax16":
                                            this.Tax[16] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "maxtax":
                                            this.MaxTax = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        // Service charge slots 1 to 16, followed by the maxservice
                                        // count.
                                        case "servicecharge1":
                                            this.ServiceCharge[1] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge2":
                                            this.ServiceCharge[2] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge3":
                                            this.ServiceCharge[3] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge4":
                                            this.ServiceCharge[4] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge5":
                                            this.ServiceCharge[5] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge6":
                                            this.ServiceCharge[6] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge7":
                                            this.ServiceCharge[7] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge8":
                                            this.ServiceCharge[8] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge9":
                                            this.ServiceCharge[9] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge10":
                                            this.ServiceCharge[10] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge11":
                                            this.ServiceCharge[11] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge12":
                                            this.ServiceCharge[12] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge13":
                                            this.ServiceCharge[13] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge14":
                                            this.ServiceCharge[14] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge15":
                                            this.ServiceCharge[15] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "servicecharge16":
                                            this.ServiceCharge[16] = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "maxservice":
                                            this.MaxService = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        // Remaining single-value fields; if a tag repeats, its
                                        // last occurrence wins.
                                        case "tip":
                                            this.Tip = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "totalamount":
                                            this.TotalAmount = Utilities.StringToDouble(objChildNode.InnerText);
                                            break;
                                        case "covers":
                                            this.Covers = Utilities.StringToInt(objChildNode.InnerText);
                                            break;
                                        case "checknumber":
                                            this.CheckNumber = Utilities.StringToLong(objChildNode.InnerText);
                                            break;
                                        case "postimeout":
                                            this.PosTimeOut = Utilities.StringToInt(objChildNode.InnerText);
                                            break;

                                    }

                                }
                            }
                        }
                    }
                }



                // IsError stays false whenever the text loaded, even if it held no RoomData
                // element and nothing was filled.
                return result;

            }

            #endregion
            #endregion

        }
    }
}
