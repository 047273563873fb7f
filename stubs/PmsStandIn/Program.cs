// A plain stand-in for the hotel property-management system (PMS), for running LanleRen here; the
// real PMS is a host program and is not rebuilt. It listens on 127.0.0.1 (port 5009 unless one is
// given), reads STX ... ETX records and answers each from the small guest list below: PostInquiry
// with a PostList of the guests whose room number or last name matches, PostRequest with a
// PostAnswer (OK for an occupied room, NG otherwise), and LinkAlive with a LinkAlive.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace PmsStandIn
{
    static class Program
    {
        // Room number, reservation ID, last name, first name.
        static readonly string[][] m_arrGuests =
        {
            new[] { "101", "5001", "Smith", "John" },
            new[] { "102", "5002", "Jones", "Mary" },
            new[] { "205", "5003", "Smith", "Anna" },
        };

        //-----------------------------------------------------------------------
        static void Main(string[] args)
        {
            int iPort = args.Length > 0 ? int.Parse(args[0]) : 5009;
            TcpListener objListener = new TcpListener(IPAddress.Loopback, iPort);
            objListener.Start();
            Console.WriteLine("PMS stand-in listening on 127.0.0.1:" + iPort);

            while (true)
            {
                TcpClient objClient = objListener.AcceptTcpClient();
                new Thread(() => Serve(objClient)).Start();
            }
        }

        //-----------------------------------------------------------------------
        static void Serve(TcpClient objClient)
        {
            Console.WriteLine("Link opened");
            using (objClient)
            {
                NetworkStream objStream = objClient.GetStream();
                MemoryStream objRecord = new MemoryStream();
                int iByte;
                while ((iByte = objStream.ReadByte()) != -1)
                {
                    if (iByte == 0x02)
                    {
                        objRecord.SetLength(0);
                    }
                    else if (iByte != 0x03)
                    {
                        objRecord.WriteByte((byte)iByte);
                    }
                    else
                    {
                        string szRecord = Encoding.UTF8.GetString(objRecord.ToArray());
                        Console.WriteLine("Received: " + szRecord);
                        string szAnswer;
                        try
                        {
                            szAnswer = Answer(szRecord);
                        }
                        catch (XmlException objException)
                        {
                            Console.WriteLine("Not answered: " + objException.Message);
                            continue;
                        }
                        Console.WriteLine("Answered: " + szAnswer);
                        byte[] arrAnswer = Encoding.UTF8.GetBytes("\u0002" + szAnswer + "\u0003");
                        objStream.Write(arrAnswer, 0, arrAnswer.Length);
                    }
                }
            }
            Console.WriteLine("Link closed");
        }

        //-----------------------------------------------------------------------
        static string Answer(string szRecord)
        {
            XmlDocument objDoc = new XmlDocument();
            objDoc.LoadXml(szRecord);
            XmlElement objRequest = objDoc.DocumentElement;
            XmlElement objAnswer = objDoc.CreateElement(objRequest.Name == "PostRequest" ? "PostAnswer" : objRequest.Name == "PostInquiry" ? "PostList" : objRequest.Name);

            if (objRequest.Name == "PostInquiry")
            {
                string szWanted = objRequest.GetAttribute("InquiryInformation");
                int iMax;
                int.TryParse(objRequest.GetAttribute("MaximumReturnedMatches"), out iMax);
                // Matches come only from the three fixed guests above, by exact room number or by
                // last name ignoring case, where the PMS itself would look up its own guests.
                var arrMatches = m_arrGuests.Where(arrGuest => arrGuest[0] == szWanted || string.Equals(arrGuest[2], szWanted, StringComparison.OrdinalIgnoreCase));
                foreach (string[] arrGuest in iMax > 0 ? arrMatches.Take(iMax) : arrMatches)
                {
                    XmlElement objItem = objDoc.CreateElement("PostListItem");
                    objItem.SetAttribute("RoomNumber", arrGuest[0]);
                    objItem.SetAttribute("ReservationId", arrGuest[1]);
                    objItem.SetAttribute("LastName", arrGuest[2]);
                    objItem.SetAttribute("FirstName", arrGuest[3]);
                    objAnswer.AppendChild(objItem);
                }
            }
            else if (objRequest.Name == "PostRequest")
            {
                string szRoom = objRequest.GetAttribute("RoomNumber");
                // Occupancy is the only check made here: any listed room gets OK whatever the
                // TotalAmount, and the amount is only written to the console, not posted anywhere.
                bool bOccupied = m_arrGuests.Any(arrGuest => arrGuest[0] == szRoom);
                Console.WriteLine("Posting to room " + szRoom + ", TotalAmount " + objRequest.GetAttribute("TotalAmount") + ": " + (bOccupied ? "OK" : "NG, room not occupied"));
                objAnswer.SetAttribute("AnswerStatus", bOccupied ? "OK" : "NG");
                objAnswer.SetAttribute("RoomNumber", szRoom);
            }
            else
            {
                objAnswer.SetAttribute("Date", DateTime.Now.ToString("yyMMdd"));
                objAnswer.SetAttribute("Time", DateTime.Now.ToString("HHmmss"));
            }
            if (objRequest.HasAttribute("SequenceNumber"))
            {
                objAnswer.SetAttribute("SequenceNumber", objRequest.GetAttribute("SequenceNumber"));
            }
            return objAnswer.OuterXml;
        }
    }
}
