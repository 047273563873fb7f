using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace LanleRen
{
    /// <summary>
    /// The main window. On load it clears old logs, loads Settings.XML and starts one instance per
    /// setting: a PosLinkInstance for POSLINK and an InstanceBase TCP client for ORACLE. Every
    /// instance event becomes a status line in the list and in the log.
    /// </summary>
    public class Form1 : Form
    {
        // Settings and logs are named by appending to this path.
        private readonly string m_szAppPath = Application.StartupPath + "\\";
        private readonly Settings m_objSettings = new Settings();
        private readonly ArrayList m_arrInstances = new ArrayList();
        private readonly Hashtable m_arrInstanceSettings = new Hashtable();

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

            m_objTrayMenu.AddMenuItem(0, "Show");
            m_objTrayMenu.AddMenuItem(1, "Exit");
            m_objTrayMenu.MenuStripItemClicked += m_objTrayMenu_MenuStripItemClicked;
            m_objTrayMenu.SetNotifyIcon(m_objNotifyIcon);
            m_objNotifyIcon.Icon = SystemIcons.Application;
            m_objNotifyIcon.Text = "LanleRen";
            m_objNotifyIcon.Visible = true;

            Load += Form1_Load;
            FormClosing += Form1_FormClosing;
        }

        //-----------------------------------------------------------------------
        private void Form1_Load(object sender, EventArgs e)
        {
            LogType.ClearOldLogFiles(m_szAppPath);
            m_objSettings.LoadSettings(m_szAppPath);

            foreach (Settings.InstanceSetting objSetting in m_objSettings.Instances)
            {
                InstanceBase objInstance;
                if (objSetting.InstanceType == "POSLINK")
                {
                    objInstance = new PosLinkInstance();
                    objInstance.OnDataRecieved += PosLink_OnDataRecieved;
                }
                else if (objSetting.InstanceType == "ORACLE")
                {
                    objInstance = new InstanceBase();
                    objInstance.OnDataRecieved += Oracle_OnDataRecieved;
                }
                else
                {
                    continue;
                }

                m_arrInstances.Add(objInstance);
                m_arrInstanceSettings.Add(objInstance, objSetting);
                objInstance.OnConnect += Instance_OnConnect;
                objInstance.OnDisconnect += Instance_OnDisconnect;
                objInstance.OnServerStart += Instance_OnServerStart;
                objInstance.OnStatus += Instance_OnStatus;
                objInstance.OnDataSend += Instance_OnDataSend;

                InstanceBase.Result objResult = objInstance.Init(objSetting, m_szAppPath);
                if (!(objInstance is PosLinkInstance))
                {
                    objResult = objInstance.OpenTCPClient();
                }

                AddStatus(objInstance, objSetting.CommsTypeDescription + " Port " + objSetting.m_iPortNo.ToString() + (objResult.m_bError ? " - " + objResult.m_szError : string.Empty));
            }
        }

        //-----------------------------------------------------------------------
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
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
            Settings.InstanceSetting objSetting = (Settings.InstanceSetting)m_arrInstanceSettings[objInstance];
            string szLine = objSetting.InstanceType + " " + objSetting.m_iPortNo.ToString() + ": " + szMessage;

            LogType.Log(m_szAppPath, LogType.eLogType.eLanleRen, szLine);
            try
            {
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
            AddStatus(sender, (e.IsError ? "Send Failed " + e.Message + " " : "Sent ") + e.ReplyData);
        }

        //-----------------------------------------------------------------------
        private void Oracle_OnDataRecieved(object sender, InstanceBase.DataEventArgs e)
        {
            AddStatus(sender, e.IsError ? "Receive Failed " + e.Message : "Received " + e.ReplyData);
        }

        //-----------------------------------------------------------------------
        private void PosLink_OnDataRecieved(object sender, InstanceBase.DataEventArgs e)
        {
            AddStatus(sender, "Received " + e.Message);
        }
    }
}
