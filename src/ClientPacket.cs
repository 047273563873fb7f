/*
 * Collects bytes that arrive in pieces into one growing buffer, and cuts a text packet out of it
 * once an end marker byte arrives. A caller feeds each read to AddData, checks PacketComplete,
 * reads DataString, then calls Reset. Reset carries any bytes past the end marker into the next
 * packet. The buffer and the end position are shared by AddData and Reset, and the end position is
 * set only while PacketComplete is true.
 */
using System;
using System.Text;

namespace LanleRen
{
    public class ClientPacket
    {
        string m_szData;
        public byte[] m_arrBytes;
        private bool m_bPacketComplete = false;
        private byte m_iEndMarker;
        private byte m_iStartMarker;
        private int m_lEndMarkerPosition = -1;
        public bool m_bConnected = true;

        public ClientPacket(byte iEndMarker, byte iStartMarker)
        {
           m_iEndMarker = iEndMarker;
           m_iStartMarker = iStartMarker;
        }

        /// <summary>
        /// Decodes the whole buffer, including markers and any partial data, with the default code
        /// page. A null or empty buffer, or a failed decode, gives an empty string.
        /// </summary>
        public string CurrentData
        {
            get
            {
                string szCurrentData = String.Empty;
                if (m_arrBytes != null)
                {
                    if (m_arrBytes.Length != 0)
                    {
                        try
                        {
                            szCurrentData = System.Text.Encoding.Default.GetString(m_arrBytes, 0, m_arrBytes.Length);
                        }
                        catch
                        {
                            szCurrentData = String.Empty;
                        }
                    }
                }

                return szCurrentData;
            }
        }
        public string DataString
        {
            get
            {
                if (m_szData == null)
                {
                    return String.Empty;
                }
                else
                {
                    return m_szData;
                }
            }
            set
            {
                m_szData = value;
            }
        }

        public void AddData(byte[] arrBytes, int lBytesToAdd)
        {
            AddToArray(arrBytes, ref m_arrBytes, lBytesToAdd);

            if (m_arrBytes!= null)
            {
            if (m_arrBytes.Length != 0)
                {
                    //Step 1 check out the bytes to see if they contain an end marker, if so, the packet is done.
                    int lEndMarkerPosition = -1;
                    int lStartMarkerPosition = 0;

                    // Scans the whole buffer from index 0 on every call, so calls made after
                    // completion and before Reset find the same first end marker again. The last
                    // start marker before that end marker wins, and with no start marker the text
                    // begins at index 0.
                    for (int i = 0; i <= m_arrBytes.Length - 1; i++)
                    {
                        if (m_arrBytes[i] == m_iStartMarker)
                        {
                            lStartMarkerPosition = i + 1;
                        }
                        if (m_arrBytes[i] == m_iEndMarker)
                        {
                            m_bPacketComplete = true;
                            lEndMarkerPosition = i;
                            break;
                        }
                    }

                    if (lEndMarkerPosition != -1)
                    {
                        m_lEndMarkerPosition = lEndMarkerPosition;
                        // Example: the bytes start, a, b, end give start 1, end 3 and length 2, so
                        // the text is the two bytes between the markers.
                        int lLength = lEndMarkerPosition - lStartMarkerPosition;
                        m_szData = System.Text.Encoding.Default.GetString(m_arrBytes, lStartMarkerPosition, lLength);
                    }
                }
            }
        }

        public bool PacketComplete
        {
            get
            {
                return m_bPacketComplete;
            }
        }

        /// <summary>
        /// Starts the next packet with the bytes that came after the end marker, so a read that
        /// held the end of one packet and the start of the next loses nothing.
        /// </summary>
        public void Reset()
        {
            byte[] arrRest = null;
            // Testing completion first means m_arrBytes.Length is never read on a null buffer.
            // Example: ten bytes with the end marker at index 6 leave three bytes, indices 7 to 9.
            if (m_bPacketComplete && m_lEndMarkerPosition < m_arrBytes.Length - 1)
            {
                arrRest = new byte[m_arrBytes.Length - m_lEndMarkerPosition - 1];
                Array.Copy(m_arrBytes, m_lEndMarkerPosition + 1, arrRest, 0, arrRest.Length);
            }
            m_bPacketComplete = false;
            m_lEndMarkerPosition = -1;
            m_arrBytes = null;
            m_szData = string.Empty;
            if (arrRest != null)
                AddData(arrRest, arrRest.Length);
        }

        /// <summary>
        /// Grows arrMain by lBytesToAdd and copies that many bytes from the front of arrToAdd onto
        /// its end, so a partly filled receive buffer adds only its used bytes. Example: 4 held
        /// plus 3 added gives 7, copied at offset 4.
        /// </summary>
        private void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
        {
            long lSize = 0;

            if (arrMain != null)
            {
                lSize = arrMain.Length;
                System.Array.Resize(ref arrMain, (int)(lSize + lBytesToAdd));
            }
            else
            {
                arrMain = new byte[(int)lBytesToAdd];
            }
            System.Array.Copy(arrToAdd, 0, arrMain, lSize, lBytesToAdd);
        }
    }
}
