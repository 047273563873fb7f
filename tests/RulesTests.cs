/*
 * Tests program classes directly, with no running process. Settings loading and lookups, PosLink
 * message decoding and reply building, the sequence-number file, log writing and cleanup, TCP
 * server and client behaviour, and packet framing are each covered by their own class. Classes
 * that touch files make a unique temp folder ending in a slash, because the code under test joins
 * file names straight onto the folder string. xUnit builds a new instance for each test, so each
 * test gets a fresh folder and Dispose removes it.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace LanleRen.Tests
{
    //-----------------------------------------------------------------------
    public class SettingsTests : IDisposable
    {
        private readonly string m_szFolder = Path.Combine(Path.GetTempPath(), "LanleRenSettings" + Guid.NewGuid().ToString("N")) + "/";

        public SettingsTests()
        {
            Directory.CreateDirectory(m_szFolder);
        }

        public void Dispose()
        {
            Directory.Delete(m_szFolder, true);
        }

        /// <summary>
        /// Wraps the fragment in one ORACLE instance, asserts that the file loads, and returns that
        /// first instance for lookup tests.
        /// </summary>
        private Settings.InstanceSetting LoadOne(string szInstance)
        {
            File.WriteAllText(m_szFolder + "Settings.XML", "<Settings><Instance><Type>ORACLE</Type>" + szInstance + "</Instance></Settings>");
            Settings objSettings = new Settings();
            Assert.True(objSettings.LoadSettings(m_szFolder));
            return (Settings.InstanceSetting)objSettings.Instances[0];
        }

        [Fact]
        public void RevenueCentreLooksUpSeatingAreaThenPosLocationThenWorkstation()
        {
            Settings.InstanceSetting objSetting = LoadOne(
                "<RevenueCentre SeatingArea=\"3\" RevenueCentre=\"30\"/>" +
                "<RevenueCentre PosLocation=\"4\" RevenueCentre=\"40\"/>" +
                "<RevenueCentre EcrNo=\"W5\" RevenueCentre=\"50\"/>" +
                "<RevenueCentre SeatingArea=\"6\" RevenueCentre=\"0\"/>");

            // Seating area 3 matches first, so the result is 30 even though position 4 and
            // workstation W5 also have entries.
            Assert.Equal(30, objSetting.GetRevenueCentre(3, 4, "W5"));
            // Seating area 9 has no entry, so the lookup falls to position 4 and returns 40; 50
            // below needs both seating area and position to miss.
            Assert.Equal(40, objSetting.GetRevenueCentre(9, 4, "W5"));
            Assert.Equal(50, objSetting.GetRevenueCentre(9, 9, "W5"));
            // Seating area 6 is mapped to 0, and nothing else matches W9 or position 9, so the
            // result is 0.
            Assert.Equal(0, objSetting.GetRevenueCentre(6, 9, "W9"));
        }

        [Fact]
        public void ServingTimeTakesFirstWindowHoldingTheTime()
        {
            Settings.InstanceSetting objSetting = LoadOne(
                "<ServingTime ID=\"1\" TimeFrom=\"06:00:00\" TimeTo=\"11:59:59\"/>" +
                "<ServingTime ID=\"2\" TimeFrom=\"11:00:00\" TimeTo=\"18:00:00\"/>" +
                "<ServingTime ID=\"3\" TimeFrom=\"22:00:00\" TimeTo=\"02:00:00\"/>");

            // 11:30 lies in both window 1 and window 2, and the first listed window wins.
            Assert.Equal(1, objSetting.GetServingTimeNo(DateTime.Today.AddHours(11.5)));
            // Exactly 18:00 still counts as window 2, so TimeTo is inclusive; one second later no
            // window holds the time and the result is 0.
            Assert.Equal(2, objSetting.GetServingTimeNo(DateTime.Today.AddHours(18)));
            Assert.Equal(0, objSetting.GetServingTimeNo(DateTime.Today.AddHours(18).AddSeconds(1)));
            // The test expects 0 at 23:00, so window 3, whose TimeTo is before its TimeFrom, holds
            // no time here.
            Assert.Equal(0, objSetting.GetServingTimeNo(DateTime.Today.AddHours(23)));
        }

        [Fact]
        public void BrokenFileLoadsNothing()
        {
            // The root element is never closed, so the XML cannot parse; the asserts expect a
            // false result and no instance partly loaded.
            File.WriteAllText(m_szFolder + "Settings.XML", "<Settings><Instance><Type>POSLINK</Type></Instance>");
            Settings objSettings = new Settings();
            Assert.False(objSettings.LoadSettings(m_szFolder));
            Assert.Empty(objSettings.Instances);
        }
    }

    //-----------------------------------------------------------------------
    public class PosLinkMessageTests
    {
        [Fact]
        public void DecodeFillsTheMessage()
        {
            // Subtotal2 lands in SubTotal[2], and Covers "x" is not a number, so it gives 0
            // without marking a decode error.
            PosLinkInstance.PosLinkMessage objMessage = PosLinkInstance.DecodeMessage(
                "<RoomData><Command>PostRequest</Command><Guid>g1</Guid><SiteID>0001</SiteID>" +
                "<RoomNumber>101</RoomNumber><SeatingArea>3</SeatingArea><Subtotal2>12.50</Subtotal2>" +
                "<MaxSubtotal>2</MaxSubtotal><TotalAmount>20.5</TotalAmount><CreditLimitOverride>true</CreditLimitOverride>" +
                "<ServingTime>4</ServingTime><Covers>x</Covers></RoomData>");

            Assert.False(objMessage.DecodeError);
            Assert.Equal("PostRequest", objMessage.m_szCommand);
            Assert.Equal("g1", objMessage.m_szGUID);
            Assert.Equal("101", objMessage.RoomNo);
            Assert.Equal(3, objMessage.SeatingArea);
            Assert.Equal(12.5, objMessage.SubTotal[2]);
            Assert.Equal(2, objMessage.MaxSub);
            Assert.Equal(20.5, objMessage.TotalAmount);
            Assert.True(objMessage.CreditlimitOverride);
            Assert.Equal(4, objMessage.ServiceTime);
            Assert.Equal(0, objMessage.Covers);
        }

        [Fact]
        public void ReadsAreCutToTheirLimits()
        {
            // Each field is cut to its limit: SiteID 7 chars to 5, RoomNumber 12 to 10, WaiterID
            // and WorkstationId 19 to 16.
            PosLinkInstance.PosLinkMessage objMessage = PosLinkInstance.DecodeMessage(
                "<RoomData><SiteID>ABCDEFG</SiteID><RoomNumber>123456789012</RoomNumber>" +
                "<WaiterID>W234567890123456789</WaiterID><WorkstationId>S234567890123456789</WorkstationId></RoomData>");

            Assert.Equal("ABCDE", objMessage.SiteID);
            Assert.Equal("1234567890", objMessage.RoomNo);
            Assert.Equal("W234567890123456", objMessage.WaiterID);
            Assert.Equal("S234567890123456", objMessage.WorkstationId);
        }

        [Fact]
        public void MalformedXmlIsADecodeError()
        {
            // The Command element is not closed, so parsing fails; the asserts expect the error
            // message prefix and an empty command string rather than null.
            PosLinkInstance.PosLinkMessage objMessage = PosLinkInstance.DecodeMessage("<RoomData><Command>PostInquiry</RoomData>");

            Assert.True(objMessage.DecodeError);
            Assert.StartsWith("XML ERROR: ", objMessage.DecodeErrorMessage);
            Assert.Equal(string.Empty, objMessage.m_szCommand);
        }

        [Fact]
        public void SendStringFramesItemsThenGuidAndCommand()
        {
            PosLinkInstance.PosLinkMessage objMessage = PosLinkInstance.DecodeMessage("<RoomData><Command>PostInquiry</Command><Guid>g1</Guid></RoomData>");
            // The text comes first and the element name second, giving <Error>bad</Error>.
            // AddElementCommand inserts its XML as given.
            objMessage.AddCommand("bad", "Error");
            objMessage.AddElementCommand("<PostList/>");

            // Added items keep their order, Guid and Command follow them at the end, and the whole
            // response is framed as STX ... EOT.
            Assert.Equal("\u0002<RoomDataResponse><Error>bad</Error><PostList/><Guid>g1</Guid><Command>PostInquiry</Command></RoomDataResponse>\u0004", objMessage.SendString());
        }
    }

    //-----------------------------------------------------------------------
    public class SequenceNoTests : IDisposable
    {
        private readonly string m_szFolder = Path.Combine(Path.GetTempPath(), "LanleRenSeq" + Guid.NewGuid().ToString("N")) + "/";

        public SequenceNoTests()
        {
            Directory.CreateDirectory(m_szFolder);
        }

        public void Dispose()
        {
            Directory.Delete(m_szFolder, true);
        }

        [Fact]
        public void NextNoStartsAtOneAndCountsUp()
        {
            // With no NextNo.txt the first number is 1, and after two calls the file holds 3, the
            // number the next call will hand out.
            Assert.Equal(1, SequenceNo.NextNo(m_szFolder));
            Assert.Equal(2, SequenceNo.NextNo(m_szFolder));
            Assert.Equal("3", File.ReadAllText(m_szFolder + "NextNo.txt").Trim());
        }

        [Fact]
        public void NextNoWrapsAt999999()
        {
            // The file says the next number is 999999. After the call that takes it, the count
            // starts again at 1.
            File.WriteAllText(m_szFolder + "NextNo.txt", "999999");
            SequenceNo.NextNo(m_szFolder);
            Assert.Equal(1, SequenceNo.NextNo(m_szFolder));
        }

        [Fact]
        public void BadContentOrEmptyFileRestartsAtOne()
        {
            // Text that is not a number restarts at 1, as does an empty file, and the count then
            // goes on to 2 as usual.
            File.WriteAllText(m_szFolder + "NextNo.txt", "abc");
            Assert.Equal(1, SequenceNo.NextNo(m_szFolder));

            File.WriteAllText(m_szFolder + "NextNo.txt", string.Empty);
            Assert.Equal(1, SequenceNo.NextNo(m_szFolder));
            Assert.Equal(2, SequenceNo.NextNo(m_szFolder));
        }
    }

    //-----------------------------------------------------------------------
    public class LogTypeTests : IDisposable
    {
        private readonly string m_szFolder = Path.Combine(Path.GetTempPath(), "LanleRenLog" + Guid.NewGuid().ToString("N")) + "/";

        public void Dispose()
        {
            Directory.Delete(m_szFolder, true);
        }

        [Fact]
        public void LogWritesTheDaysFile()
        {
            // The log folder does not exist yet, so this also checks that cleanup on a missing
            // folder does not throw before Log creates it.
            LogType.ClearOldLogFiles(m_szFolder);
            LogType.Log(m_szFolder, LogType.eLogType.eLanleRen, "hello");

            string szFile = m_szFolder + "LogFiles/" + DateTime.Now.ToString("yyyyMMdd") + "LanleRen.Log";
            // The line ends with a pipe and the message, so only that end is checked.
            Assert.EndsWith("|hello", File.ReadAllText(szFile).TrimEnd());
        }

        [Fact]
        public void ClearOldLogFilesDeletesByAgeOnly()
        {
            string szLogs = m_szFolder + "LogFiles/";
            Directory.CreateDirectory(szLogs);
            // The dates in these names contradict their write times on purpose. The file named for
            // a later year is 41 days old by write time, and the one named for an earlier year is
            // 39 days old.
            File.WriteAllText(szLogs + "20990101LanleRen.Log", "old");
            File.SetLastWriteTime(szLogs + "20990101LanleRen.Log", DateTime.Now.AddDays(-41));
            File.WriteAllText(szLogs + "20000101LanleRen.Log", "recent");
            File.SetLastWriteTime(szLogs + "20000101LanleRen.Log", DateTime.Now.AddDays(-39));
            File.WriteAllText(szLogs + "Other.txt", "other");
            File.SetLastWriteTime(szLogs + "Other.txt", DateTime.Now.AddDays(-41));

            LogType.ClearOldLogFiles(m_szFolder);

            // Deletion follows last write time, not the date in the name, and the cut-off falls
            // between 39 and 41 days. Other.txt is old but kept, so only log files are removed.
            Assert.False(File.Exists(szLogs + "20990101LanleRen.Log"));
            Assert.True(File.Exists(szLogs + "20000101LanleRen.Log"));
            Assert.True(File.Exists(szLogs + "Other.txt"));
        }
    }

    //-----------------------------------------------------------------------
    public class TcpLinkTests
    {
        [Fact]
        public void ServerStartedAgainListensOnTheNewPort()
        {
            TcpServerEx objServer = new TcpServerEx();
            // The last two arguments are passed as given. Each test uses its own ports so tests
            // running in parallel do not collide.
            Assert.True(objServer.StartServer(27121, string.Empty, 4, 2));
            objServer.StopServer();
            Assert.True(objServer.StartServer(27122, string.Empty, 4, 2));
            try
            {
                // The TcpClient constructor connects at once and throws if nothing listens on
                // 27122, so an empty using block is enough to prove the new port is live.
                using (TcpClient objClient = new TcpClient("127.0.0.1", 27122))
                {
                }
            }
            finally
            {
                objServer.StopServer();
            }
        }

        [Fact]
        public void ServerGoesOnAcceptingAfterAConnectHandlerFails()
        {
            TcpServerEx objServer = new TcpServerEx();
            int iConnects = 0;
            // The first handler call throws and the second does not. Interlocked is used because
            // the handler runs on the server's threads, not the test thread.
            objServer.OnConnect += (objSender, e) => { if (Interlocked.Increment(ref iConnects) == 1) throw new InvalidOperationException(); };
            Assert.True(objServer.StartServer(27123, string.Empty, 4, 2));
            try
            {
                using (TcpClient objFirst = new TcpClient("127.0.0.1", 27123))
                using (TcpClient objSecond = new TcpClient("127.0.0.1", 27123))
                {
                    // A count of 2 within 5 s shows the second connection was still accepted after
                    // the first handler threw.
                    Assert.True(ProgramRun.WaitFor(() => iConnects == 2, 5));
                }
            }
            finally
            {
                objServer.StopServer();
            }
        }

        [Fact]
        public void ClosedClientFailsToConnect()
        {
            TcpClientEx objClient = new TcpClientEx();
            objClient.Close();
            // Connect after Close reports the failure through m_bError in its result rather than
            // by throwing.
            Assert.True(objClient.Connect("127.0.0.1", 27124).m_bError);
        }
    }

    //-----------------------------------------------------------------------
    public class FramingTests
    {
        private static byte[] Bytes(string szText)
        {
            return Encoding.ASCII.GetBytes(szText);
        }

        [Fact]
        public void ClientPacketTakesTextAfterLastStartUpToEnd()
        {
            // The end byte EOT is passed before the start byte STX here.
            ClientPacket objPacket = new ClientPacket(0x04, 0x02);
            // Only the first 4 bytes count. "ab" after the STX is pending, with no end byte yet.
            objPacket.AddData(Bytes("x\u0002ab"), 4);
            Assert.False(objPacket.PacketComplete);

            // A new STX drops the pending "ab", EOT completes the packet, and "ef" after it is
            // left out, giving "cd".
            objPacket.AddData(Bytes("\u0002cd\u0004ef"), 6);
            Assert.True(objPacket.PacketComplete);
            Assert.Equal("cd", objPacket.DataString);
        }

        [Fact]
        public void TcpClientPacketRunsFromStxToEtx()
        {
            // Here the start byte comes first: the packet runs from STX to ETX, and the two
            // markers are removed from Data.
            TcpClientEx.GetPacketResult objPacket = new TcpClientEx.GetPacketResult(0x02, 0x03);
            objPacket.AddData(Bytes("\u0002<A/>"), 5);
            Assert.False(objPacket.PacketComplete);

            objPacket.AddData(Bytes("\u0003"), 1);
            Assert.True(objPacket.PacketComplete);
            Assert.Equal("<A/>", objPacket.Data);
        }

        [Fact]
        public void SerialPacketEndsAtLineFeed()
        {
            // Although it is built with STX and EOT, the packet completes at a line feed, with no
            // STX needed, and Data excludes the line feed.
            SerialPortEx.cGetPacketResult objPacket = new SerialPortEx.cGetPacketResult(0x02, 0x04);
            objPacket.AddData(Bytes("AB"), 2);
            Assert.False(objPacket.PacketComplete);

            objPacket.AddData(Bytes("\n"), 1);
            Assert.True(objPacket.PacketComplete);
            Assert.Equal("AB", objPacket.Data);
        }
    }
}
