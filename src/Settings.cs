/*
 * Loads the application's Settings.XML into a list of InstanceSetting objects, first writing a
 * default file with three instances when none exists. LoadSettings hands each Instance element to
 * InitFromNode. InitFromNode reads the child elements by lowercased name into communication
 * parameters and fills lookup tables for revenue centres, serving times and rooms. Callers then
 * resolve values from those tables through GetRevenueCentre, GetServingTimeNo and GetRooms. The
 * list is cleared at the start of every load, so a load that fails partway leaves it empty or
 * partly filled.
 */
using System;
using System.Collections;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Windows.Forms;
using System.Xml;

namespace LanleRen
{
    public class Settings
    {
        /// <summary>
        /// Stored as an integer in the CommsType element, so the default file's 1 and 2 select
        /// serial and TCP/IP. Any other number still casts, and CommsTypeDescription reports it as
        /// None.
        /// </summary>
        public enum eCommsType : int
        {
            eNONE = 0,
            eSerial = 1,
            eTCPIP = 2
        }

        #region "Instance"



        /// <summary>
        /// Refilled by LoadSettings with one InstanceSetting per Instance element that has
        /// children, in document order.
        /// </summary>
        private ArrayList m_arrInstances = new ArrayList();

        public ArrayList Instances
        {
            get
            {
                return m_arrInstances;
            }
        }

        #endregion

        /// <summary>
        /// Holds the values of one Instance element. Scalar settings keep the last matching child
        /// element, while revenue centres, rooms and serving times build up in tables as elements
        /// are read.
        /// </summary>
        public class InstanceSetting
        {
            /// <summary>
            /// One revenue centre entry; a single record can be filed under its seating area, POS
            /// location and workstation at the same time.
            /// </summary>
            private class RevenueCentreRec
            {
                public long m_lRevenueCentre;
                public long m_lSeatingArea;
                public int m_iPosLocation;
                public string m_szWorkstationID;
            }

            /// <summary>
            /// One time window from a ServingTime element; its id is the number GetServingTimeNo
            /// returns when the window matches.
            /// </summary>
            private class ServingTimeRec
            {
                public int m_iServingTime;
                public string m_szTimeFrom;
                public string m_szTimeTo;

                /// <summary>
                /// True when dtDate lies between the two bounds, both ends included. Both bounds
                /// are built by Utilities.MakeDateFromTimeString from the current date, not from
                /// dtDate. Returns false when either time string is empty or the id is not
                /// positive.
                /// </summary>
                public bool InTime(System.DateTime dtDate)
                {
                    if (m_szTimeFrom != null && m_szTimeFrom.Length > 0 && m_szTimeTo != null && m_szTimeTo.Length > 0 && m_iServingTime > 0)
                    {
                        System.DateTime dtTimeFrom = Utilities.MakeDateFromTimeString(System.DateTime.Now, m_szTimeFrom);
                        System.DateTime dtTimeTo = Utilities.MakeDateFromTimeString(System.DateTime.Now, m_szTimeTo);

                        if ((dtDate >= dtTimeFrom) && (dtDate <= dtTimeTo))
                            return true;
                        else
                            return false;
                    }
                    else
                        return false;
                }
            }

            /// <summary>
            /// Key joins the room number and site, so room 101 at site 0001 gives 101:0001. The
            /// getters turn null into empty, so a room with no site gives 101: as its key.
            /// </summary>
            public class RoomRec
            {
                public string m_szRoomNo;
                public string m_szSiteID;
                public string Key
                {
                    get
                    {
                        return RoomNo + ":" + SiteID;
                    }
                }
                public string RoomNo
                {
                    get { if (m_szRoomNo == null) return string.Empty; else return m_szRoomNo; }
                    set
                    {
                        m_szRoomNo = value;
                    }
                }

                public string SiteID
                {
                    get { if (m_szSiteID == null) return string.Empty; else return m_szSiteID; }
                    set
                    {
                        m_szSiteID = value;
                    }
                }
            }

            private string m_szType;
            public eCommsType m_eCommsType;
            public int m_iKeepAliveMinutes;
            public int m_iTimeoutSeconds;
            public int m_iPortNo;
            private string m_szIPAddress;
            private string m_szSiteID;
            private ArrayList m_arrServingTime = new ArrayList();
            /// <summary>
            /// The three lookup tables are keyed by seating area (long), POS location (int) and
            /// workstation ID (string). Hashtable compares boxed keys, so a lookup must use the
            /// same type as the stored key or it finds nothing.
            /// </summary>
            Hashtable m_arrSeatingAreaRevenueCentres = new Hashtable();
            Hashtable m_arrPosLocationRevenueCentres = new Hashtable();
            Hashtable m_arrEcrRevenueCentres = new Hashtable();
            private int m_iBaud;
            private bool m_bDTREnable;
            private bool m_bRTSEnable;
            private Handshake m_eHandshake;
            private Parity m_eParity;
            private StopBits m_eStopBits;
            private int m_iDataBits;
            private int m_iTestRoom;
            /// <summary>
            /// Keyed by room number alone, so of two Room elements with the same id but different
            /// hotelid, only the later one is kept.
            /// </summary>
            private SortedList m_arrRoomNos = new SortedList();

            /// <summary>
            /// Unset, zero or negative values report 1.
            /// </summary>
            public int TestRoom
            {
                get
                {
                    if (m_iTestRoom < 1)
                        return 1;
                    else
                        return m_iTestRoom;
                }
            }

            /// <summary>
            /// Checks the windows in file order and returns the id of the first that contains
            /// dtTime, so overlapping windows resolve to the earlier element. Returns 0 when no
            /// window matches.
            /// </summary>
            public int GetServingTimeNo(System.DateTime dtTime)
            {
                foreach (ServingTimeRec objServingTime in m_arrServingTime)
                {
                    if (objServingTime.InTime(dtTime))
                    {
                        return objServingTime.m_iServingTime;
                    }
                }
                return 0;
            }

            /// <summary>
            /// Returns a new list holding only the rooms whose site equals szSiteID, with null
            /// treated as empty, keyed by RoomRec.Key so results sort by that combined string. The
            /// list is new, but the RoomRec objects in it are the stored ones.
            /// </summary>
            public SortedList GetRooms(string szSiteID)
            {
                SortedList arrRoomNos = new SortedList();

                if (m_arrRoomNos != null)
                {
                    foreach (DictionaryEntry objPair in m_arrRoomNos)
                    {
                        var objRoomRec = (RoomRec)objPair.Value;
                        if ((objRoomRec.SiteID ?? "") == (szSiteID ?? ""))
                        {
                            if (!arrRoomNos.ContainsKey(objRoomRec.Key))
                                arrRoomNos.Add(objRoomRec.Key, objRoomRec);
                        }
                    }
                }
                return arrRoomNos;
            }

            /// <summary>
            /// Tries the seating area first, then the POS location, then the workstation, and
            /// returns the first revenue centre found, or 0 when none matches. Example: with
            /// seating area 2 mapped to 20 and workstation W1 mapped to 30, (2, 0, W1) gives 20 and
            /// (5, 0, W1) gives 30. A null szWorkstationID makes Hashtable.ContainsKey throw
            /// ArgumentNullException when the first two tiers miss.
            /// </summary>
            public long GetRevenueCentre(long lSeatingArea, int iPosLocation, string szWorkstationID)
            {
                RevenueCentreRec objRevenueCentreRec;

                // See if there is any revenue centre for the SeatingArea, if so return it
                if (m_arrSeatingAreaRevenueCentres.ContainsKey(lSeatingArea))
                {
                    objRevenueCentreRec = (RevenueCentreRec)m_arrSeatingAreaRevenueCentres[lSeatingArea];
                    if (objRevenueCentreRec != null)
                        return objRevenueCentreRec.m_lRevenueCentre;
                }

                // and then the PosLocation, if so return it
                if (m_arrPosLocationRevenueCentres.ContainsKey(iPosLocation))
                {
                    objRevenueCentreRec = (RevenueCentreRec)m_arrPosLocationRevenueCentres[iPosLocation];
                    if (objRevenueCentreRec != null)
                        return objRevenueCentreRec.m_lRevenueCentre;
                }

                // and then the Workstation, if so return it
                if (m_arrEcrRevenueCentres.ContainsKey(szWorkstationID))
                {
                    objRevenueCentreRec = (RevenueCentreRec)m_arrEcrRevenueCentres[szWorkstationID];
                    if (objRevenueCentreRec != null)
                        return objRevenueCentreRec.m_lRevenueCentre;
                }

                return 0;
            }

            #region "CommVars"

            public bool DTREnable
            {
                get
                {
                    return m_bDTREnable;
                }
                set
                {
                    m_bDTREnable = value;
                }
            }

            public bool RTSEnable
            {
                get
                {
                    return m_bRTSEnable;
                }
                set
                {
                    m_bRTSEnable = value;
                }
            }

            public int BaudRate
            {
                get
                {
                    return m_iBaud;
                }
                set
                {
                    m_iBaud = value;
                }
            }

            public Handshake HandShake
            {
                get
                {
                    return m_eHandshake;
                }
                set
                {
                    m_eHandshake = value;
                }
            }

            public Parity Parity
            {
                get
                {
                    return m_eParity;
                }
                set
                {
                    m_eParity = value;
                }
            }

            public StopBits StopBits
            {
                get
                {
                    return m_eStopBits;
                }
                set
                {
                    m_eStopBits = value;
                }
            }

            public int DataBits
            {
                get
                {
                    return m_iDataBits;
                }
                set
                {
                    m_iDataBits = value;
                }
            }

            #endregion

            #region "Props"

            /// <summary>
            /// Trimmed of leading and trailing spaces with Visual Basic Trim on every read; a null
            /// field reads as empty. InstanceType and IPAddress below follow the same rule.
            /// </summary>
            public string SiteID
            {
                get
                {
                    if (m_szSiteID == null)
                        return string.Empty;
                    else
                        return Microsoft.VisualBasic.Strings.Trim(m_szSiteID);
                }
            }

            public string InstanceType
            {
                get
                {
                    if (m_szType == null)
                        return string.Empty;
                    else
                        return Microsoft.VisualBasic.Strings.Trim(m_szType);
                }
            }

            public string IPAddress
            {
                get
                {
                    if (m_szIPAddress == null)
                        return string.Empty;
                    else
                        return Microsoft.VisualBasic.Strings.Trim(m_szIPAddress);
                }
            } // IPAddress
            #endregion

            #region "Procedures"

            /// <summary>
            /// Maps the comms type to display text; any value outside the enum, such as an
            /// unexpected number cast from the file, gives None.
            /// </summary>
            public string CommsTypeDescription
            {
                get
                {
                    switch (m_eCommsType)
                    {
                        case eCommsType.eSerial:
                            return "Serial";

                        case eCommsType.eTCPIP:
                            return "TCP/IP";

                        default:
                            return "None";
                    }
                }
            }
            
            /// <summary>
            /// Reads each child element of an Instance node, matching names through
            /// ToLowerInvariant, so PortBaud and portbaud are the same setting. Unknown names are
            /// ignored, and a repeated scalar element overwrites the earlier value. Integers are
            /// cast straight to Parity, StopBits and Handshake without range checks, so undefined
            /// numbers are stored as they are. The lookup tables are not cleared first, so calling
            /// this twice on one instance merges both sets.
            /// </summary>
            public void InitFromNode(XmlNode objNode)
            {
                RevenueCentreRec objRevenueRec;

                foreach (XmlNode objSubnode in objNode.ChildNodes)
                {
                    switch (objSubnode.Name.ToLowerInvariant())
                    {
                        case "type":
                            {
                                m_szType = Utilities.StringtoString(objSubnode.InnerText);
                                break;
                            }
                        case "commstype":
                            {
                                m_eCommsType = (eCommsType)Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "keepaliveminutes":
                            {
                                m_iKeepAliveMinutes = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "timeoutseconds":
                            {
                                m_iTimeoutSeconds = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "portno":
                            {
                                m_iPortNo = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "ipaddress":
                            {
                                m_szIPAddress = Utilities.StringtoString(objSubnode.InnerText);
                                break;
                            }
                        case "portbaud":
                            {
                                m_iBaud = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "siteid":
                            {
                                m_szSiteID = Utilities.StringtoString(objSubnode.InnerText);
                                break;
                            }
                        case "parity":
                            {
                                m_eParity = (System.IO.Ports.Parity)Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "stopbits":
                            {
                                m_eStopBits = (System.IO.Ports.StopBits)Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "rtsenable":
                            {
                                m_bRTSEnable = Utilities.StringToBool(objSubnode.InnerText);
                                break;
                            }
                        case "dtrenable":
                            {
                                m_bDTREnable = Utilities.StringToBool(objSubnode.InnerText);
                                break;
                            }
                        case "handshake":
                            {
                                m_eHandshake = (System.IO.Ports.Handshake)Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "databits":
                            {
                                m_iDataBits = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        case "testroom":
                            {
                                m_iTestRoom = Utilities.StringToInt(objSubnode.InnerText);
                                break;
                            }
                        // Attribute names are lowercased as well. The record is filed only when
                        // its RevenueCentre is positive, and only under each key that is positive
                        // or non-empty. A later element with the same key replaces the earlier one
                        // through Remove then Add, which avoids the duplicate-key exception from
                        // Hashtable.Add.
                        case "revenuecentre":
                            {
                                // There is a revenue centre attribute for a location
                                if (objSubnode.Attributes != null)
                                {
                                    objRevenueRec = new RevenueCentreRec();

                                    foreach (XmlAttribute objAttri in objSubnode.Attributes)
                                    {
                                        switch (objAttri.Name.ToLowerInvariant())
                                        {
                                            case "revenuecentre":
                                                {
                                                    objRevenueRec.m_lRevenueCentre = Utilities.StringToLong(objAttri.InnerText);
                                                    break;
                                                }
                                            case "seatingarea":
                                                {
                                                    objRevenueRec.m_lSeatingArea = Utilities.StringToLong(objAttri.InnerText);
                                                    break;
                                                }
                                            case "poslocation":
                                                {
                                                    objRevenueRec.m_iPosLocation = Utilities.StringToInt(objAttri.InnerText);
                                                    break;
                                                }
                                            case "ecrno":
                                                {
                                                    objRevenueRec.m_szWorkstationID = Utilities.StringtoString(objAttri.InnerText);
                                                    break;
                                                }
                                        }
                                    }

                                    // Example: SeatingArea 1, PosLocation 3 and RevenueCentre 7
                                    // file one shared record under seating area 1 and POS location
                                    // 3, but not under any workstation.
                                    if (objRevenueRec.m_lRevenueCentre > 0)
                                    {
                                        if (objRevenueRec.m_lSeatingArea > 0)
                                        {
                                            if (m_arrSeatingAreaRevenueCentres.ContainsKey(objRevenueRec.m_lSeatingArea))
                                                m_arrSeatingAreaRevenueCentres.Remove(objRevenueRec.m_lSeatingArea);
                                            m_arrSeatingAreaRevenueCentres.Add(objRevenueRec.m_lSeatingArea, objRevenueRec);
                                        }

                                        if (objRevenueRec.m_iPosLocation > 0)
                                        {
                                            if (m_arrPosLocationRevenueCentres.ContainsKey(objRevenueRec.m_iPosLocation))
                                                m_arrPosLocationRevenueCentres.Remove(objRevenueRec.m_iPosLocation);
                                            m_arrPosLocationRevenueCentres.Add(objRevenueRec.m_iPosLocation, objRevenueRec);
                                        }

                                        if (objRevenueRec.m_szWorkstationID != null && objRevenueRec.m_szWorkstationID.Length > 0)
                                        {
                                            if (m_arrEcrRevenueCentres.ContainsKey(objRevenueRec.m_szWorkstationID))
                                                m_arrEcrRevenueCentres.Remove(objRevenueRec.m_szWorkstationID);
                                            m_arrEcrRevenueCentres.Add(objRevenueRec.m_szWorkstationID, objRevenueRec);
                                        }
                                    }
                                }
                                break;
                            }
                        // Rooms without an id attribute are dropped; hotelid becomes the site that
                        // GetRooms filters on, and reads as empty when it is absent.
                        case "room":
                            {
                                // There is a room Attribute
                                if (objSubnode.Attributes != null)
                                {
                                    RoomRec objRoomRec;

                                    objRoomRec = new RoomRec();
                                    foreach (XmlAttribute objAttri in objSubnode.Attributes)
                                    {
                                        switch (objAttri.Name.ToLowerInvariant())
                                        {
                                            case "id":
                                                {
                                                    objRoomRec.RoomNo = Utilities.StringtoString(objAttri.InnerText);
                                                    break;
                                                }
                                            case "hotelid":
                                                {
                                                    objRoomRec.SiteID = Utilities.StringtoString(objAttri.InnerText);
                                                    break;

                                                }
                                        }
                                    }

                                    if (objRoomRec.RoomNo.Length > 0)
                                    {
                                        if (m_arrRoomNos.ContainsKey(objRoomRec.RoomNo))
                                            m_arrRoomNos.Remove(objRoomRec.RoomNo);
                                        m_arrRoomNos.Add(objRoomRec.RoomNo, objRoomRec);
                                    }
                                }
                                break;
                            }
                        // A serving time is kept only with a positive id and both time attributes
                        // present. Entries are appended, so repeated ids all stay and
                        // GetServingTimeNo returns the first window that matches.
                        case "servingtime":
                            {
                                // There is a serving Time Attribute
                                if (objSubnode.Attributes != null)
                                {
                                    var objServingRec = new ServingTimeRec();

                                    foreach (XmlAttribute objAttri in objSubnode.Attributes)
                                    {
                                        switch (objAttri.Name.ToLowerInvariant())
                                        {
                                            case "id":
                                                {
                                                    objServingRec.m_iServingTime = Utilities.StringToInt(objAttri.InnerText);
                                                    break;
                                                }
                                            case "timefrom":
                                                {
                                                    objServingRec.m_szTimeFrom = Utilities.StringtoString(objAttri.InnerText);
                                                    break;
                                                }
                                            case "timeto":
                                                {
                                                    objServingRec.m_szTimeTo = Utilities.StringtoString(objAttri.InnerText);
                                                    break;
                                                }
                                        }
                                    }

                                    if (objServingRec.m_iServingTime > 0 && objServingRec.m_szTimeFrom != null && objServingRec.m_szTimeTo != null)
                                        m_arrServingTime.Add(objServingRec);
                                }
                                break;
                            }
                        // XML comments inside an Instance, such as the commented examples in the
                        // default file, arrive here and are skipped.
                        case "#comment":
                            {
                                break;
                            }
                    }
                }
            }
            #endregion
        }

        /// <summary>
        /// Writes a starter file in ASCII with two instances of one type, one TCP/IP and one
        /// serial, plus a TCP/IP instance of a second type carrying address, site, timeout and
        /// keep-alive values. The mixed-case element names work because InitFromNode lowercases
        /// them. Nothing is written when OpenStreamWriter returns null.
        /// </summary>
        private void CreateDefaultFile(String szFile)
        {
            StreamWriter outputFile = Utilities.OpenStreamWriter(ref szFile, false, false, Encoding.ASCII);

            if (outputFile != null)
            {
                outputFile.WriteLine("<Settings>");
                outputFile.WriteLine("   <Instance>");
                outputFile.WriteLine("      <Type>POSLINK</Type>");
                outputFile.WriteLine("      <CommsType>2</CommsType>");
                outputFile.WriteLine("      <PortNo>1001</PortNo>");
                outputFile.WriteLine("   </Instance>");

                // PosLink Settings for serial comm type
                outputFile.WriteLine("   <Instance>");
                outputFile.WriteLine("      <Type>POSLINK</Type>");
                outputFile.WriteLine("      <CommsType>1</CommsType>");
                outputFile.WriteLine("      <PortNo>1</PortNo>");
                outputFile.WriteLine("      <PortBaud>9600</PortBaud>");
                outputFile.WriteLine("      <HandShake>0</HandShake>");
                outputFile.WriteLine("      <Parity>0</Parity>");
                outputFile.WriteLine("      <StopBits>1</StopBits>");
                outputFile.WriteLine("      <DataBits>8</DataBits>");
                outputFile.WriteLine("      <DTREnable>true</DTREnable>");
                outputFile.WriteLine("      <RTSEnable>true</RTSEnable>");
                outputFile.WriteLine("   </Instance>");

                // Oracle Settings
                outputFile.WriteLine("   <Instance>");
                outputFile.WriteLine("      <Type>ORACLE</Type>");
                outputFile.WriteLine("      <CommsType>2</CommsType>");
                outputFile.WriteLine("      <PortNo>5009</PortNo>");
                outputFile.WriteLine("      <IPAddress>127.0.0.1</IPAddress>");
                outputFile.WriteLine("      <SiteID>0001</SiteID>");
                outputFile.WriteLine("      <TimeOutSeconds>5</TimeOutSeconds>");
                outputFile.WriteLine("      <KeepAliveMinutes>5</KeepAliveMinutes>");
                // Left as XML comments so they parse to nothing until uncommented; each shows the
                // attribute form InitFromNode expects for serving times and revenue centres.
                outputFile.WriteLine("      <!--<ServingTime ID=\"1\" TimeFrom=\"00:00:00\" TimeTo=\"18:00:59\"/>-->");
                outputFile.WriteLine("      <!--<ServingTime ID=\"2\" TimeFrom=\"19:00:00\" TimeTo=\"23:59:59\"/>-->");
                outputFile.WriteLine("      <!--<RevenueCentre SeatingArea=\"1\" RevenueCentre=\"1\"/>-->");
                outputFile.WriteLine("      <!--<RevenueCentre SeatingArea=\"2\" RevenueCentre=\"2\"/>-->");
                outputFile.WriteLine("    </Instance>");
                outputFile.WriteLine("</Settings>");
                Utilities.CloseStreamWriter(ref outputFile);
            }
        }

        /// <summary>
        /// Returns true when at least one Instance element with children was read. szAppPath is
        /// joined to the file name without a separator, so it must already end with one. A missing
        /// file is created first. Any load or parse exception is swallowed, keeping whatever
        /// instances were added before it and the success flag as it stood.
        /// </summary>
        public bool LoadSettings(String szAppPath)
        {
            bool bSuccess = false;

            // Cleared first so that reloading replaces the list instead of appending to it.
            if (m_arrInstances != null)
                m_arrInstances.Clear();

            if (szAppPath != null)
            {
                String szFile = szAppPath + "Settings.XML";
                // Create the Settings file
                if (Utilities.FileExists(szFile) == false)
                {
                    CreateDefaultFile(szFile);
                }

                // Checked again because CreateDefaultFile may fail to write the file; in that case
                // the method returns false with an empty list.
                if (Utilities.FileExists(szFile) == true)
                {
                    XmlDocument objXmlDoc = new XmlDocument();
                    try
                    {
                        objXmlDoc.Load(szFile);

                        // Matches Instance elements at any depth, by exact case; an Instance with
                        // no child nodes is skipped.
                        XmlNodeList objNodelist = objXmlDoc.GetElementsByTagName("Instance");
                        if (objNodelist != null)
                        {
                            foreach (XmlNode objNode in objNodelist)
                            {
                                if (objNode.HasChildNodes)
                                {
                                    InstanceSetting objInstance = new InstanceSetting();
                                    objInstance.InitFromNode(objNode);
                                    bSuccess = true;

                                    m_arrInstances.Add(objInstance);
                                }
                            }
                        }
                    }
                    catch (Exception) { }
                }
            }
            return bSuccess;
        }
    }
}
