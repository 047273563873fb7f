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
        public bool m_bConnected = true;

        public ClientPacket(byte iEndMarker, byte iStartMarker)
        {
           m_iEndMarker = iEndMarker;
           m_iStartMarker = iStartMarker;
        }

        public string CurrentData
        {
            get
            {
                string STuff = String.Empty;
                if (m_arrBytes != null)
                {
                    if (m_arrBytes.Length != 0)
                    {
                        try
                        {
                            STuff = System.Text.Encoding.Default.GetString(m_arrBytes, 0, m_arrBytes.Length);
                        }
                        catch
                        {
                            STuff = String.Empty;
                        }
                    }
                }

                return STuff;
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

        public void Reset()
        {
            m_bPacketComplete = false;
            m_arrBytes = null;
            m_szData = string.Empty;
        }

        private void AddToArray(byte[] arrToAdd, ref byte[] arrMain, long lBytesToAdd)
        {
            long l_Size = 0;

            if (arrMain != null)
            {
                l_Size = arrMain.Length;
                System.Array.Resize(ref arrMain, (int)(l_Size + lBytesToAdd - 1 + 1));
            }
            else
            {
                arrMain = new byte[((int)(lBytesToAdd - 1 + 1))];
            }
            System.Array.Copy(arrToAdd, 0, arrMain, l_Size, lBytesToAdd);
        }
    }
}
