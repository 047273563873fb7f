/*
 * Runs the whole program with a POSLINK instance on serial port 1 and an ORACLE instance linked to
 * a FakePms on loopback port 27115. One test sends a framed PostInquiry from the terminal end of
 * the serial pair and checks that the PMS request and the relayed reply come through. The other
 * closes the window while the serial link is open and expects the process to exit and drop its PMS
 * link. Both share the fixed port and window title, hence the non-parallel collection.
 */
using System.IO;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xunit;

namespace LanleRen.Tests
{
    /// <summary>
    /// CloseWindow finds the program's window by its title, so no other run's window may stand beside it.
    /// </summary>
    [CollectionDefinition("Alone", DisableParallelization = true)]
    public class AloneCollection { }

    [Collection("Alone")]
    public class SerialTests
    {
        private const string m_szSettings = "<Settings><Instance><Type>POSLINK</Type><CommsType>1</CommsType><PortNo>1</PortNo><PortBaud>9600</PortBaud>" +
            "<Parity>0</Parity><StopBits>1</StopBits><DataBits>8</DataBits><DTREnable>true</DTREnable><RTSEnable>true</RTSEnable></Instance>" +
            "<Instance><Type>ORACLE</Type><CommsType>2</CommsType><PortNo>27115</PortNo><IPAddress>127.0.0.1</IPAddress><SiteID>0001</SiteID></Instance></Settings>";

        //-----------------------------------------------------------------------
        [Fact]
        public async Task SerialTerminalGetsTheRoomDataResponse()
        {
            using (FakePms objPms = new FakePms(27115))
            using (ProgramRun objRun = new ProgramRun(m_szSettings, true))
            {
                NetworkStream objPmsLink = objPms.WaitForLink();
                Assert.True(ProgramRun.WaitFor(() => objRun.LogText.Contains("POSLINK 1: Started On Port 1")), objRun.LogText);

                // Buffer size 1 makes each write reach the terminal at once, instead of waiting in
                // a FileStream buffer.
                using (FileStream objTerminal = new FileStream(Path.Combine(objRun.m_szFolder, "TERMINAL"), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1))
                {
                    ProgramRun.Send(objTerminal, "ENQ|<RoomData><Command>PostInquiry</Command><Guid>s1</Guid><SiteID>0001</SiteID><InquiryInformation>101</InquiryInformation></RoomData>", (char)4);
                    Assert.StartsWith("<PostInquiry InquiryInformation=\"101\" ", ProgramRun.ReadPacket(objPmsLink, (char)3));
                    ProgramRun.Send(objPmsLink, "<PostList><PostListItem RoomNumber=\"101\"/></PostList>", (char)3);

                    // ReadPacket cannot time out on this FileStream, so it runs on a task and
                    // WhenAny caps the wait at 20 s.
                    Task<string> objReply = Task.Run(() => ProgramRun.ReadPacket(objTerminal, (char)4));
                    Assert.Same(objReply, await Task.WhenAny(objReply, Task.Delay(20000)));
                    Assert.Equal("<RoomDataResponse><PostList><PostListItem RoomNumber=\"101\"/></PostList><Guid>s1</Guid><Command>PostInquiry</Command></RoomDataResponse>", await objReply);
                }
            }
        }

        //-----------------------------------------------------------------------
        [Fact]
        public void ClosingTheWindowEndsTheProgramWhileTheSerialLinkIsOpen()
        {
            using (FakePms objPms = new FakePms(27115))
            using (ProgramRun objRun = new ProgramRun(m_szSettings, true))
            {
                NetworkStream objPmsLink = objPms.WaitForLink();
                Assert.True(ProgramRun.WaitFor(() => objRun.LogText.Contains("POSLINK 1: Started On Port 1")), objRun.LogText);
                // Retried because the window may not exist yet when the log line appears.
                Assert.True(ProgramRun.WaitFor(() => ProgramRun.CloseWindow("LanleRen")));

                Assert.True(objRun.m_objProcess.WaitForExit(10000), objRun.LogText);
                objPmsLink.ReadTimeout = 5000;
                // Read returning 0 means the program closed the PMS link; a timeout would throw
                // IOException and fail the test instead.
                Assert.Equal(0, objPmsLink.Read(new byte[1], 0, 1));
            }
        }
    }
}
