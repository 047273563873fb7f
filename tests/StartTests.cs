/*
 * Starts the program in a fresh run folder and checks, through its log, that it writes three
 * default instances and a LogFiles folder, accepts a terminal on port 1001, and logs connection
 * failures for the other two.
 */
using System.IO;
using System.Net.Sockets;
using Xunit;

namespace LanleRen.Tests
{
    public class StartTests
    {
        //-----------------------------------------------------------------------
        [Fact]
        public void FirstStartWritesDefaultSettingsAndAcceptsTerminal()
        {
            using (ProgramRun objRun = new ProgramRun(null))
            {
                // The log text is passed as the message so a timed-out wait shows the whole log.
                Assert.True(ProgramRun.WaitFor(() => objRun.LogText.Contains("POSLINK 1001: TCP/IP Port 1001")), objRun.LogText);
                Assert.True(Directory.Exists(Path.Combine(objRun.m_szFolder, "LogFiles")));

                Settings objSettings = new Settings();
                Assert.True(objSettings.LoadSettings(objRun.m_szFolder + "/"));
                Assert.Equal(3, objSettings.Instances.Count);

                using (TcpClient objTerminal = ProgramRun.ConnectTerminal(1001))
                {
                    Assert.True(ProgramRun.WaitFor(() => objRun.LogText.Contains("POSLINK 1001: Connected 127.0.0.1")), objRun.LogText);
                }
                Assert.True(ProgramRun.WaitFor(() => objRun.LogText.Contains("ORACLE 5009: TCP/IP Port 5009 - Failed To Connect To 127.0.0.1 On Port 5009")), objRun.LogText);
                // No wait here: assumes this was logged before the 5009 failure appeared.
                Assert.Contains("POSLINK 1: Serial Port 1 - Failed To Open Serial Port 1", objRun.LogText);
            }
        }
    }
}
