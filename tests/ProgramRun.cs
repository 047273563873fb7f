using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace LanleRen.Tests
{
    /// <summary>
    /// Runs LanleRen.exe as the user would, from a fresh folder of its own, under mono with
    /// MONO_IOMAP=all, on the display that the test command gives.
    /// </summary>
    public sealed class ProgramRun : IDisposable
    {
        public readonly string m_szFolder = Path.Combine(Path.GetTempPath(), "LanleRen" + Guid.NewGuid().ToString("N"));
        private readonly Process m_objProcess;

        //-----------------------------------------------------------------------
        public ProgramRun(string szSettings, string szPreload = null)
        {
            Directory.CreateDirectory(m_szFolder);
            File.Copy(typeof(Form1).Assembly.Location, Path.Combine(m_szFolder, "LanleRen.exe"));
            if (szSettings != null)
            {
                File.WriteAllText(Path.Combine(m_szFolder, "Settings.XML"), szSettings);
            }

            ProcessStartInfo objStart = new ProcessStartInfo("mono", "LanleRen.exe");
            objStart.WorkingDirectory = m_szFolder;
            objStart.UseShellExecute = false;
            objStart.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (szPreload != null)
            {
                objStart.EnvironmentVariables["LD_PRELOAD"] = szPreload;
            }
            m_objProcess = Process.Start(objStart);
        }

        //-----------------------------------------------------------------------
        public string LogText
        {
            get
            {
                string szFile = Path.Combine(m_szFolder, "LogFiles", DateTime.Now.ToString("yyyyMMdd") + "LanleRen.Log");
                if (!File.Exists(szFile))
                {
                    return string.Empty;
                }
                using (FileStream objStream = new FileStream(szFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                {
                    return new StreamReader(objStream).ReadToEnd();
                }
            }
        }

        //-----------------------------------------------------------------------
        public static bool WaitFor(Func<bool> objCondition, int iSeconds = 20)
        {
            DateTime dtEnd = DateTime.Now.AddSeconds(iSeconds);
            while (!objCondition())
            {
                if (DateTime.Now > dtEnd)
                {
                    return false;
                }
                Thread.Sleep(100);
            }
            return true;
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Connects to the program's terminal port, retrying while it starts.
        /// </summary>
        public static TcpClient ConnectTerminal(int iPort)
        {
            TcpClient objClient = null;
            WaitFor(delegate
            {
                try
                {
                    objClient = new TcpClient("127.0.0.1", iPort);
                    return true;
                }
                catch (SocketException)
                {
                    return false;
                }
            });
            Assert.NotNull(objClient);
            return objClient;
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Sends one packet, STX text EOT, and returns the text of the reply packet, or null when
        /// nothing whole comes back in time.
        /// </summary>
        public static string Exchange(Stream objStream, string szText)
        {
            Send(objStream, szText, (char)4);
            return ReadPacket(objStream, (char)4);
        }

        //-----------------------------------------------------------------------
        public static void Send(Stream objStream, string szText, char cEnd)
        {
            byte[] arrPacket = Encoding.UTF8.GetBytes("\u0002" + szText + cEnd);
            objStream.Write(arrPacket, 0, arrPacket.Length);
        }

        //-----------------------------------------------------------------------
        public static string ReadPacket(Stream objStream, char cEnd)
        {
            StringBuilder objReply = new StringBuilder();
            objStream.ReadTimeout = 20000;
            try
            {
                int iByte;
                while ((iByte = objStream.ReadByte()) != -1 && iByte != cEnd)
                {
                    objReply.Append((char)iByte);
                }
                return iByte == cEnd ? objReply.ToString().TrimStart('\u0002') : null;
            }
            catch (IOException)
            {
                return null;
            }
        }

        //-----------------------------------------------------------------------
        public void Dispose()
        {
            try
            {
                m_objProcess.Kill();
                m_objProcess.WaitForExit(5000);
            }
            catch (Exception) { }
            try
            {
                Directory.Delete(m_szFolder, true);
            }
            catch (Exception) { }
        }
    }
}
