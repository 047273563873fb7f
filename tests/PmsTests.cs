/*
 * End-to-end tests in which the tests play both a terminal and the PMS. Each test starts the
 * program with SettingsXml and its own pair of ports, sends EOT-ended ENQ packets as the terminal,
 * and reads and answers ETX-ended records as the PMS. The assertions cover the record the PMS
 * receives, from attribute order to values taken from settings, and the RoomDataResponse the
 * terminal gets back. One test uses no PMS at all to check the error answers, and another restarts
 * the PMS to check that the link comes back.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using Xunit;

namespace LanleRen.Tests
{
    /// <summary>
    /// A terminal over TCP and the test in the PMS's place, with the program between them. The
    /// tests' ports lie below Linux's ephemeral range, so no connect takes one as its own source
    /// port and so reaches itself while nothing listens yet.
    /// </summary>
    public class PmsTests
    {
        /// <summary>
        /// Terminal packets end with EOT, and PMS records with ETX.
        /// </summary>
        private const char EOT = (char)4;
        private const char ETX = (char)3;

        //-----------------------------------------------------------------------
        internal static string SettingsXml(int iTerminalPort, int iPmsPort)
        {
            return "<Settings><Instance><Type>POSLINK</Type><CommsType>2</CommsType><PortNo>" + iTerminalPort + "</PortNo></Instance>" +
                "<Instance><Type>ORACLE</Type><CommsType>2</CommsType><PortNo>" + iPmsPort + "</PortNo><IPAddress>127.0.0.1</IPAddress>" +
                "<SiteID>0001</SiteID><TimeOutSeconds>3</TimeOutSeconds><RevenueCentre SeatingArea=\"3\" RevenueCentre=\"7\"/>" +
                "<ServingTime ID=\"4\" TimeFrom=\"00:00:00\" TimeTo=\"23:59:59\"/></Instance></Settings>";
        }

        //-----------------------------------------------------------------------
        [Fact]
        public void InquiryComesBackWithThePmsPostList()
        {
            // The fake PMS is listening before the program starts, so the program's first connect
            // succeeds.
            using (FakePms objPms = new FakePms(27111))
            using (ProgramRun objRun = new ProgramRun(SettingsXml(27101, 27111)))
            {
                // Waiting for the link first ensures the program is connected before the terminal
                // sends.
                NetworkStream objPmsLink = objPms.WaitForLink();
                using (TcpClient objTerminal = ProgramRun.ConnectTerminal(27101))
                {
                    ProgramRun.Send(objTerminal.GetStream(), "ENQ|<RoomData><Command>PostInquiry</Command><Guid>g1</Guid><SiteID>0001</SiteID>" +
                        "<InquiryInformation>101</InquiryInformation><SeatingArea>5</SeatingArea><RevenueCenter>9</RevenueCenter></RoomData>", EOT);

                    string szRecord = ProgramRun.ReadPacket(objPmsLink, ETX);
                    // SeatingArea 5 has no mapping, so RevenueCenter keeps the message's 9. With
                    // no NextNo.txt written, the first record gets SequenceNumber 1.
                    Assert.StartsWith("<PostInquiry InquiryInformation=\"101\" ", szRecord);
                    Assert.Contains(" SequenceNumber=\"1\" RevenueCenter=\"9\" ", szRecord);

                    ProgramRun.Send(objPmsLink, "<PostList><PostListItem RoomNumber=\"101\" LastName=\"Smith\"/></PostList>", ETX);
                    // The PMS reply is embedded verbatim, followed by the request's Guid and
                    // Command.
                    Assert.Equal("<RoomDataResponse><PostList><PostListItem RoomNumber=\"101\" LastName=\"Smith\"/></PostList>" +
                        "<Guid>g1</Guid><Command>PostInquiry</Command></RoomDataResponse>", ProgramRun.ReadPacket(objTerminal.GetStream(), EOT));
                }
            }
        }

        //-----------------------------------------------------------------------
        [Fact]
        public void PostingReachesThePmsWithTotalsAndSettings()
        {
            using (FakePms objPms = new FakePms(27112))
            using (ProgramRun objRun = new ProgramRun(SettingsXml(27102, 27112)))
            {
                // Written before any request, so the posting's record draws 41.
                File.WriteAllText(Path.Combine(objRun.m_szFolder, "NextNo.txt"), "41");
                NetworkStream objPmsLink = objPms.WaitForLink();
                using (TcpClient objTerminal = ProgramRun.ConnectTerminal(27102))
                {
                    ProgramRun.Send(objTerminal.GetStream(), "ENQ|<RoomData><Command>PostRequest</Command><Guid>g2</Guid><SiteID>0001</SiteID>" +
                        "<RoomNumber>101</RoomNumber><LastName>Smith \"Jr\"</LastName><SeatingArea>3</SeatingArea><RevenueCenter>9</RevenueCenter><ServingTime>8</ServingTime>" +
                        "<TotalAmount>25.5</TotalAmount><MaxSubtotal>2</MaxSubtotal><Subtotal1>20</Subtotal1><Subtotal2>5.5</Subtotal2><Subtotal3>1</Subtotal3></RoomData>", EOT);

                    XmlDocument objRecord = new XmlDocument();
                    // The record is parsed as XML so the checks hold whatever the attribute order.
                    // This also proves the quotes in LastName were escaped.
                    objRecord.LoadXml(ProgramRun.ReadPacket(objPmsLink, ETX));
                    XmlElement objPosting = objRecord.DocumentElement;
                    Assert.Equal("PostRequest", objPosting.Name);
                    Assert.Equal("101", objPosting.GetAttribute("RoomNumber"));
                    Assert.Equal("Smith \"Jr\"", objPosting.GetAttribute("LastName"));
                    Assert.Equal("25.5", objPosting.GetAttribute("TotalAmount"));
                    Assert.Equal("20", objPosting.GetAttribute("Subtotal1"));
                    Assert.Equal("5.5", objPosting.GetAttribute("Subtotal2"));
                    // MaxSubtotal 2 stops the list before Subtotal3, even though the message
                    // carries one.
                    Assert.False(objPosting.HasAttribute("Subtotal3"));
                    // Both values come from the settings, replacing the message's 9 and 8.
                    Assert.Equal("7", objPosting.GetAttribute("RevenueCenter"));
                    Assert.Equal("4", objPosting.GetAttribute("ServingTime"));
                    Assert.Equal("41", objPosting.GetAttribute("SequenceNumber"));

                    ProgramRun.Send(objPmsLink, "<PostAnswer AnswerStatus=\"OK\" RoomNumber=\"101\" SequenceNumber=\"41\"/>", ETX);
                    Assert.Equal("<RoomDataResponse><PostAnswer AnswerStatus=\"OK\" RoomNumber=\"101\" SequenceNumber=\"41\"/>" +
                        "<Guid>g2</Guid><Command>PostRequest</Command></RoomDataResponse>", ProgramRun.ReadPacket(objTerminal.GetStream(), EOT));
                }
            }
        }

        //-----------------------------------------------------------------------
        [Fact]
        public void FaultsComeBackAsErrorItems()
        {
            // No fake PMS is started here, so the ORACLE link never connects.
            using (ProgramRun objRun = new ProgramRun(SettingsXml(27104, 27114)))
            using (TcpClient objTerminal = ProgramRun.ConnectTerminal(27104))
            {
                Stream objStream = objTerminal.GetStream();

                // The unclosed Command element fails to decode, so the answer is the decode error.
                Assert.StartsWith("<RoomDataResponse><Error>XML ERROR: ", ProgramRun.Exchange(objStream, "ENQ|<RoomData><Command>PostInquiry</RoomData>"));
                // No ORACLE link is configured for SiteID 0002.
                Assert.Equal("<RoomDataResponse><Error>No PMS Link For SiteID 0002</Error><Guid>g2</Guid><Command>PostInquiry</Command></RoomDataResponse>",
                    ProgramRun.Exchange(objStream, "ENQ|<RoomData><Command>PostInquiry</Command><Guid>g2</Guid><SiteID>0002</SiteID></RoomData>"));
                // SiteID 0001 has a link even though it is down, so Refund reaches the command
                // check.
                Assert.Equal("<RoomDataResponse><Error>Command Not Supported: Refund</Error><Guid>g3</Guid><Command>Refund</Command></RoomDataResponse>",
                    ProgramRun.Exchange(objStream, "ENQ|<RoomData><Command>Refund</Command><Guid>g3</Guid><SiteID>0001</SiteID></RoomData>"));

                // Two requests in one write are both answered.
                ProgramRun.Send(objStream, "ENQ|<RoomData><Guid>g5</Guid><SiteID>0002</SiteID></RoomData>\u0004\u0002ENQ|<RoomData><Guid>g6</Guid><SiteID>0002</SiteID></RoomData>", EOT);
                Assert.Contains("<Guid>g5</Guid>", ProgramRun.ReadPacket(objStream, EOT));
                Assert.Contains("<Guid>g6</Guid>", ProgramRun.ReadPacket(objStream, EOT));

                // No PMS listens on 27114.
                string szReply = ProgramRun.Exchange(objStream, "ENQ|<RoomData><Command>PostInquiry</Command><Guid>g4</Guid><SiteID>0001</SiteID></RoomData>");
                // The error text depends on how the send or reply failed, so only the framing
                // around it is checked.
                Assert.StartsWith("<RoomDataResponse><Error>", szReply);
                Assert.EndsWith("</Error><Guid>g4</Guid><Command>PostInquiry</Command></RoomDataResponse>", szReply);
            }
        }

        //-----------------------------------------------------------------------
        [Fact]
        public void RestartedPmsIsReconnected()
        {
            using (ProgramRun objRun = new ProgramRun(SettingsXml(27103, 27113)))
            {
                // The first PMS accepts the link and is then disposed, which drops it.
                using (FakePms objPms = new FakePms(27113))
                {
                    objPms.WaitForLink();
                }

                using (FakePms objPms = new FakePms(27113))
                using (TcpClient objTerminal = ProgramRun.ConnectTerminal(27103))
                {
                    // The new link appears only after the program's link timer notices the drop
                    // and reopens it, on its 5-second cycle.
                    NetworkStream objPmsLink = objPms.WaitForLink();
                    ProgramRun.Send(objTerminal.GetStream(), "ENQ|<RoomData><Command>PostInquiry</Command><Guid>g5</Guid><SiteID>0001</SiteID></RoomData>", EOT);
                    Assert.StartsWith("<PostInquiry ", ProgramRun.ReadPacket(objPmsLink, ETX));
                    // An empty PostList still comes back to the terminal inside RoomDataResponse.
                    ProgramRun.Send(objPmsLink, "<PostList/>", ETX);
                    Assert.StartsWith("<RoomDataResponse><PostList/>", ProgramRun.ReadPacket(objTerminal.GetStream(), EOT));
                }
            }
        }
    }
}
