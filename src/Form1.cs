/*
 * Bridges PosLink terminals to PMS hosts. The load handler builds one instance per setting and
 * records each in a list and a settings table. Every instance event becomes a status line prefixed
 * with its type and port. An ENQ packet is decoded, matched by SiteID to an ORACLE link, and
 * turned into a PostInquiry or PostRequest record; the PMS answer, or an error, is written back
 * into the event's ReplyData. Exchanges on one link are serialised by locking the instance, and a
 * five-second timer takes the same lock without waiting to reopen dropped links and send
 * keep-alives.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

namespace LanleRen
{
    /// <summary>
    /// The main window. On load it clears old logs, loads Settings.XML and starts one instance per
    /// setting: a PosLinkInstance for POSLINK and an InstanceBase TCP client for ORACLE. Every
    /// instance event becomes a status line in the list and in the log. A terminal's request goes
    /// to the PMS over the ORACLE link of its SiteID, and the PMS's answer goes back to the terminal.
    /// </summary>
    public class Form1 : Form
    {
        // Settings and logs are named by appending to this path.
        private readonly string m_szAppPath = Application.StartupPath + "\\";
        /// <summary>
        /// All built instances, in settings order. FindOracle returns the first match from this
        /// list, and the link timer walks it. It is only filled during load, before the timer
        /// starts.
        /// </summary>
        private readonly ArrayList m_arrInstances = new ArrayList();
        /// <summary>
        /// Maps each instance to its Settings.InstanceSetting. AddStatus casts the entry without a
        /// null check, so every object passed to AddStatus must have been added here first.
        /// </summary>
        private readonly Hashtable m_arrInstanceSettings = new Hashtable();
        /// <summary>
        /// Holds the time each ORACLE link last started an exchange, and only ORACLE instances have
        /// entries. PmsExchange writes it from the terminal's event thread while the timer reads it
        /// on the window thread, hence the synchronized wrapper.
        /// </summary>
        private readonly Hashtable m_arrLastExchange = Hashtable.Synchronized(new Hashtable());
        /// <summary>
        /// A WinForms timer, so Tick runs on the window thread. That thread is also the one that
        /// blocks when a keep-alive waits for its reply.
        /// </summary>
        private readonly System.Windows.Forms.Timer m_objLinkTimer = new System.Windows.Forms.Timer();

        private readonly ListBox m_lstStatus = new ListBox();
        private readonly NotifyIcon m_objNotifyIcon = new NotifyIcon();
        private readonly MenuStripEx m_objTrayMenu = new MenuStripEx();

        //-----------------------------------------------------------------------
        public Form1()
        {
            Text = "LanleRen";
            ClientSize = new Size(640, 360);
            m_lstStatus.Dock = DockStyle.Fill;
            m_lstStatus.HorizontalScrollbar = true;
            Controls.Add(m_lstStatus);

            // The click handler matches on the item text, not the index, so these strings must
            // stay identical to the ones compared there.
            m_objTrayMenu.AddMenuItem(0, "Show");
            m_objTrayMenu.AddMenuItem(1, "Exit");
            m_objTrayMenu.MenuStripItemClicked += m_objTrayMenu_MenuStripItemClicked;
            m_objTrayMenu.SetNotifyIcon(m_objNotifyIcon);
            m_objNotifyIcon.Icon = SystemIcons.Application;
            m_objNotifyIcon.Text = "LanleRen";
            m_objNotifyIcon.Visible = true;

            // Links are checked every 5 seconds, so a reconnect or keep-alive can start up to 5
            // seconds after it falls due.
            m_objLinkTimer.Interval = 5000;
            m_objLinkTimer.Tick += m_objLinkTimer_Tick;

            Load += Form1_Load;
            FormClosing += Form1_FormClosing;
        }

        //-----------------------------------------------------------------------
        private void Form1_Load(object sender, EventArgs e)
        {
            // Old logs are cleared before the settings are read, so this step uses only the
            // application path.
            Settings objSettings = new Settings();
            LogType.ClearOldLogFiles(m_szAppPath);
            objSettings.LoadSettings(m_szAppPath);

            foreach (Settings.InstanceSetting objSetting in objSettings.Instances)
            {
                InstanceBase objInstance;
                // The type match is exact and case-sensitive. Any other type is skipped entirely:
                // it gets no events, no status line and no entry in either table.
                if (objSetting.InstanceType == "POSLINK")
                {
                    objInstance = new PosLinkInstance();
                    objInstance.OnDataRecieved += PosLink_OnDataRecieved;
                }
                else if (objSetting.InstanceType == "ORACLE")
                {
                    objInstance = new InstanceBase();
                    objInstance.OnDataRecieved += Oracle_OnDataRecieved;
                    // Seeding the time now means the first keep-alive falls KeepAliveMinutes after
                    // load. It also means the timer's cast always finds a value for an ORACLE
                    // link.
                    m_arrLastExchange[objInstance] = DateTime.Now;
                }
                else
                {
                    continue;
                }

                // The instance is registered and its handlers attached before Init runs, so events
                // raised during Init or OpenTCPClient can already be turned into status lines.
                m_arrInstances.Add(objInstance);
                m_arrInstanceSettings.Add(objInstance, objSetting);
                objInstance.OnConnect += Instance_OnConnect;
                objInstance.OnDisconnect += Instance_OnDisconnect;
                objInstance.OnServerStart += Instance_OnServerStart;
                objInstance.OnStatus += Instance_OnStatus;
                objInstance.OnDataSend += Instance_OnDataSend;

                InstanceBase.Result objResult = objInstance.Init(objSetting, m_szAppPath);
                // Only PMS links are opened as TCP clients here. For them the status line reports
                // the OpenTCPClient result; for a PosLinkInstance it reports the Init result.
                if (!(objInstance is PosLinkInstance))
                {
                    objResult = objInstance.OpenTCPClient();
                }

                // The result is one line per instance, such as "... Port 27111" on success, with "
                // - " and the error text appended when m_bError is set.
                AddStatus(objInstance, objSetting.CommsTypeDescription + " Port " + objSetting.m_iPortNo.ToString() + (objResult.m_bError ? " - " + objResult.m_szError : string.Empty));
            }
            // Started only after every instance exists, so each Tick sees the complete list.
            m_objLinkTimer.Start();
        }

        //-----------------------------------------------------------------------
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Stopped first so that no later Tick reopens a link after it has been closed below.
            m_objLinkTimer.Stop();
            foreach (InstanceBase objInstance in m_arrInstances)
            {
                objInstance.CloseInstance();
            }
            m_objNotifyIcon.Visible = false;
        }

        //-----------------------------------------------------------------------
        private void m_objTrayMenu_MenuStripItemClicked(object sender, MenuStripEx.MenuStripExEventArgs e)
        {
            if (e.MenuItemText == "Show")
            {
                Show();
                WindowState = FormWindowState.Normal;
                Activate();
            }
            else if (e.MenuItemText == "Exit")
            {
                Close();
            }
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Logs the line, then adds it to the list on the window's thread; events arrive on worker
        /// threads.
        /// </summary>
        private void AddStatus(object objInstance, string szMessage)
        {
            // If the object was never registered, objSetting is null and the next line throws.
            Settings.InstanceSetting objSetting = (Settings.InstanceSetting)m_arrInstanceSettings[objInstance];
            string szLine = objSetting.InstanceType + " " + objSetting.m_iPortNo.ToString() + ": " + szMessage;

            // The log is written before the list update, so the line is kept even when the window
            // can no longer take it.
            LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, szLine);
            try
            {
                // The timestamp is taken when the delegate runs on the window thread, not when the
                // event fired. Exceptions, for example while the window is closing and its handle
                // is gone, are swallowed so a status line never breaks the caller.
                BeginInvoke((MethodInvoker)delegate { m_lstStatus.Items.Add(DateTime.Now.ToString("HH:mm:ss") + " " + szLine); });
            }
            catch (Exception) { }
        }

        //-----------------------------------------------------------------------
        private void Instance_OnConnect(object sender, InstanceBase.ConnectEventArgs e)
        {
            AddStatus(sender, "Connected " + e.IPAddress);
        }

        //-----------------------------------------------------------------------
        private void Instance_OnDisconnect(object sender, InstanceBase.ConnectEventArgs e)
        {
            AddStatus(sender, "Disconnected " + e.IPAddress);
        }

        //-----------------------------------------------------------------------
        private void Instance_OnServerStart(object sender, InstanceBase.ConnectEventArgs e)
        {
            AddStatus(sender, "Started On Port " + e.m_lPortNo.ToString());
        }

        //-----------------------------------------------------------------------
        private void Instance_OnStatus(object sender, InstanceBase.DataEventArgs e)
        {
            AddStatus(sender, e.Message);
        }

        //-----------------------------------------------------------------------
        private void Instance_OnDataSend(object sender, InstanceBase.DataEventArgs e)
        {
            // Produces "Sent <data>" on success, or "Send Failed <message> <data>" when IsError is
            // set.
            AddStatus(sender, (e.IsError ? "Send Failed " + e.Message + " " : "Sent ") + e.ReplyData);
        }

        //-----------------------------------------------------------------------
        private void Oracle_OnDataRecieved(object sender, InstanceBase.DataEventArgs e)
        {
            AddStatus(sender, e.IsError ? "Receive Failed " + e.Message : "Received " + e.ReplyData);
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// The packet is a PosLink command string: the command word, FS, then the data. An ENQ's
        /// data is a RoomData request, answered with the PMS's reply record or an Error item;
        /// other packets get no reply.
        /// </summary>
        private void PosLink_OnDataRecieved(object sender, InstanceBase.DataEventArgs e)
        {
            AddStatus(sender, "Received " + e.Message);

            // The count of 2 splits only at the first FS, so the data part may itself contain FS
            // characters.
            string[] arrParts = e.Message.Split(new char[] { (char)InstanceBase.FS }, 2);
            // The "ENQ" match is case-sensitive. For any packet that returns here, ReplyData is
            // left as it was.
            if (arrParts.Length < 2 || arrParts[0] != "ENQ")
            {
                return;
            }

            PosLinkInstance.PosLinkMessage objMessage = PosLinkInstance.DecodeMessage(arrParts[1]);
            // The lookup runs even when decoding failed; its result is then not used.
            InstanceBase objOracle = FindOracle(objMessage.SiteID);
            // The order of these checks decides which error a terminal sees. A bad packet reports
            // the decode error; next a missing link, for example "No PMS Link For SiteID 0002";
            // and only a decodable request with a known SiteID reaches the command check. So
            // "Refund" for SiteID 0001 gives "Command Not Supported: Refund" even while that link
            // is down.
            if (objMessage.DecodeError)
            {
                objMessage.AddCommand(objMessage.DecodeErrorMessage, "Error");
            }
            else if (objOracle == null)
            {
                objMessage.AddCommand("No PMS Link For SiteID " + objMessage.SiteID, "Error");
            }
            else if (objMessage.m_szCommand != "PostInquiry" && objMessage.m_szCommand != "PostRequest")
            {
                objMessage.AddCommand("Command Not Supported: " + objMessage.m_szCommand, "Error");
            }
            else
            {
                // FindOracle does not check the connection, so a link that is down still gets
                // here; its failure then returns as an Error item. This call blocks the terminal's
                // event thread until the PMS answers or the link's timeout passes.
                InstanceBase.ReplyResult objReply = PmsExchange(objOracle, PmsRecord(objMessage, (Settings.InstanceSetting)m_arrInstanceSettings[objOracle]));
                if (objReply.m_bError)
                {
                    objMessage.AddCommand(objReply.ErrorString, "Error");
                }
                else
                {
                    // The PMS reply is embedded as an element, ahead of the Guid and Command the
                    // tests see in RoomDataResponse.
                    objMessage.AddElementCommand(objReply.DataString);
                }
            }
            // Every ENQ that gets past the first check ends here, so each such request receives
            // exactly one answer.
            e.ReplyData = objMessage.SendString();
        }

        //-----------------------------------------------------------------------
        private InstanceBase FindOracle(string szSiteID)
        {
            foreach (InstanceBase objInstance in m_arrInstances)
            {
                // The SiteID comparison is exact string equality, so "0001" and "1" do not match.
                if (!(objInstance is PosLinkInstance) && objInstance.SiteID == szSiteID)
                {
                    return objInstance;
                }
            }
            return null;
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// The PMS record for a PostInquiry or PostRequest, with the message's fields under the PMS's
        /// names. The revenue centre and serving time come from the ORACLE settings, or from the
        /// message when the settings give 0.
        /// </summary>
        private string PmsRecord(PosLinkInstance.PosLinkMessage objMessage, Settings.InstanceSetting objSetting)
        {
            SafeXMLDOC objRecord = new SafeXMLDOC();
            // Only "PostRequest" counts as a posting; the only other command the caller passes in
            // is PostInquiry.
            bool bPosting = objMessage.m_szCommand == "PostRequest";
            // A non-zero result overrides the message's value. In the tests, SeatingArea 3 maps to
            // 7 and replaces the message's 9, while SeatingArea 5 has no mapping and keeps the 9.
            long lRevenueCentre = objSetting.GetRevenueCentre(objMessage.SeatingArea, objMessage.PosLocation, objMessage.WorkstationId);
            // Picked by the current clock, not by the message's own time. The tests' whole-day
            // band with ID 4 replaces a message's ServingTime of 8.
            int iServingTime = objSetting.GetServingTimeNo(DateTime.Now);

            if (bPosting)
            {
                // Attributes appear in call order. The tests rely on an inquiry starting with
                // InquiryInformation and on SequenceNumber coming directly before RevenueCenter. A
                // LastName containing quotes still parses on the PMS side.
                objRecord.AddXMLString("RoomNumber", objMessage.RoomNo);
                objRecord.AddXMLString("ReservationId", objMessage.ReservationId.ToString());
                objRecord.AddXMLString("ProfileId", objMessage.ProfileId.ToString());
                objRecord.AddXMLString("LastName", objMessage.LastName);
                objRecord.AddXMLString("MatchfromPostList", objMessage.MatchfromPostList.ToString());
            }
            objRecord.AddXMLString("InquiryInformation", objMessage.InquiryInformation);
            if (!bPosting)
            {
                objRecord.AddXMLString("MaximumReturnedMatches", objMessage.MaximumReturnedMatches.ToString());
            }
            objRecord.AddXMLString("RequestType", objMessage.RequestType.ToString());
            objRecord.AddXMLString("PaymentMethod", objMessage.PaymentMethod);
            if (bPosting)
            {
                // The invariant culture keeps 25.5 as "25.5" under a culture that writes a decimal
                // comma.
                objRecord.AddXMLString("TotalAmount", objMessage.TotalAmount.ToString(CultureInfo.InvariantCulture));
                objRecord.AddXMLString("CreditLimitOverride", objMessage.CreditlimitOverride.ToString());
                objRecord.AddXMLString("Covers", objMessage.Covers.ToString());
                objRecord.AddXMLString("CheckNumber", objMessage.CheckNumber.ToString());
                objRecord.AddXMLString("Tip", objMessage.Tip.ToString(CultureInfo.InvariantCulture));
                // The message's own maximum limits the items sent: MaxSubtotal 2 sends Subtotal1
                // and Subtotal2 even when Subtotal3 is present.
                AddAmounts(objRecord, "Subtotal", objMessage.SubTotal, objMessage.MaxSub);
                AddAmounts(objRecord, "Discount", objMessage.Discounts, objMessage.MaxDisc);
                AddAmounts(objRecord, "ServiceCharge", objMessage.ServiceCharge, objMessage.MaxService);
                AddAmounts(objRecord, "Tax", objMessage.Tax, objMessage.MaxTax);
            }
            // A new number is drawn for every inquiry and posting, including ones whose exchange
            // later fails. Keep-alives do not draw one.
            objRecord.AddXMLString("SequenceNumber", SequenceNo.NextNo(m_szAppPath).ToString());
            objRecord.AddXMLString("RevenueCenter", (lRevenueCentre != 0 ? lRevenueCentre : objMessage.RevenueCenter).ToString());
            if (bPosting)
            {
                objRecord.AddXMLString("ServingTime", (iServingTime != 0 ? iServingTime : objMessage.ServiceTime).ToString());
            }
            objRecord.AddXMLString("WaiterId", objMessage.WaiterID);
            objRecord.AddXMLString("WorkstationId", objMessage.WorkstationId);
            objRecord.AddXMLString("Date", objMessage.m_szDate);
            objRecord.AddXMLString("Time", objMessage.m_szTime);
            objRecord.Trim();

            // Produces a single empty element, for example <PostInquiry InquiryInformation="101"
            // ... />.
            return "<" + objMessage.m_szCommand + " " + objRecord.XMLString + "/>";
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Adds szName1 up to szName plus iMax; the message's arrays hold items 1 to 16.
        /// </summary>
        private static void AddAmounts(SafeXMLDOC objRecord, string szName, double[] arrAmounts, int iMax)
        {
            // Index 0 is never sent. With iMax 2 the loop sends items 1 and 2; with iMax 0 or less
            // it sends nothing; with iMax 20 it stops at the array's last index.
            for (int i = 1; i <= iMax && i < arrAmounts.Length; i++)
            {
                objRecord.AddXMLString(szName + i.ToString(), arrAmounts[i].ToString(CultureInfo.InvariantCulture));
            }
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Sends one record, framed STX ... ETX, and reads the PMS's reply. One exchange at a time
        /// runs on each link.
        /// </summary>
        private InstanceBase.ReplyResult PmsExchange(InstanceBase objOracle, string szRecord)
        {
            // This is the same lock the link timer tries with Monitor.TryEnter, so the timer skips
            // a busy link. Two terminals using one link wait here in turn, holding the lock for
            // the whole send-and-reply.
            lock (objOracle)
            {
                // The time is stamped before sending, so even a failed attempt postpones the next
                // keep-alive.
                m_arrLastExchange[objOracle] = DateTime.Now;
                InstanceBase.SendResult objSend = objOracle.SendData((char)InstanceBase.STX + szRecord + (char)InstanceBase.ETX);
                if (objSend.m_bError)
                {
                    InstanceBase.ReplyResult objResult = new InstanceBase.ReplyResult();
                    objResult.m_bError = true;
                    objResult.m_bSendDataError = true;
                    objResult.ErrorString = objSend.m_szError;
                    return objResult;
                }
                // Waits up to the link's TimeOutSeconds (3 in the tests) for the PMS answer.
                return objOracle.GetReply(objOracle.TimeOutSeconds);
            }
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// The PMS links' upkeep: a link that is down is reopened, and one that has been quiet for
        /// KeepAliveMinutes sends a LinkAlive. A link in the middle of an exchange is left alone.
        /// </summary>
        private void m_objLinkTimer_Tick(object sender, EventArgs e)
        {
            foreach (InstanceBase objInstance in m_arrInstances)
            {
                // TryEnter does not wait: a link busy in an exchange is skipped until a later
                // tick, so the window thread never blocks on another thread's request.
                if (objInstance is PosLinkInstance || !Monitor.TryEnter(objInstance))
                {
                    continue;
                }
                try
                {
                    if (!objInstance.ConnectedWithPoll())
                    {
                        // The result of the reopen is not checked; a link that stays down is tried
                        // again on the next tick.
                        objInstance.OpenTCPClient();
                    }
                    else if (objInstance.KeepAliveMinutes > 0 && DateTime.Now >= ((DateTime)m_arrLastExchange[objInstance]).AddMinutes(objInstance.KeepAliveMinutes))
                    {
                        SafeXMLDOC objRecord = new SafeXMLDOC();
                        objRecord.AddXMLString("Date", DateTime.Now.ToString("yyMMdd"));
                        objRecord.AddXMLString("Time", DateTime.Now.ToString("HHmmss"));
                        objRecord.Trim();
                        // This runs on the window thread, which already holds the monitor; the
                        // lock inside PmsExchange succeeds because Monitor is reentrant. The reply
                        // is ignored, and the window stays unresponsive until it arrives or times
                        // out.
                        PmsExchange(objInstance, "<LinkAlive " + objRecord.XMLString + "/>");
                    }
                }
                finally
                {
                    // The monitor is released even if OpenTCPClient or the exchange throws, so the
                    // link is not left locked for later ticks or terminal requests.
                    Monitor.Exit(objInstance);
                }
            }
        }
    }
}
