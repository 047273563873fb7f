/*
 * Starts the program under test in a throwaway folder and gives tests ways to talk to it and end
 * it. The ProgramRun constructor copies the executable and any settings into that folder,
 * optionally runs the serial pair script, and launches mono. Dispose kills the program and any
 * pair process, then removes the folder. Static helpers poll for conditions, write and read
 * STX-led packets on any stream, and ask a window to close through Xlib. FakePms binds a loopback
 * listener before the program starts, so the program's outgoing link has somewhere to connect, and
 * hands the accepted stream to the test.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Xunit;

namespace LanleRen.Tests
{
    /// <summary>
    /// Runs LanleRen.exe as the user would, from a fresh folder of its own, under mono with
    /// MONO_IOMAP=all, on the display that the test command gives. With the serial pair, COM1 in
    /// that folder is one end of stubs/serial's pseudo-terminal pair and TERMINAL the other.
    /// </summary>
    public sealed class ProgramRun : IDisposable
    {
        /// <summary>
        /// The Guid in "N" form is 32 hex digits, so each run gets a folder of its own, and Dispose
        /// deletes only that one.
        /// </summary>
        public readonly string m_szFolder = Path.Combine(Path.GetTempPath(), "LanleRen" + Guid.NewGuid().ToString("N"));
        public readonly Process m_objProcess;
        /// <summary>
        /// Holds the process id printed by the pair script. It stays 0 without the serial pair, and
        /// Dispose reads 0 as nothing to kill.
        /// </summary>
        private readonly int m_iSerialPairID;

        //-----------------------------------------------------------------------
        public ProgramRun(string szSettings, bool bSerialPair = false)
        {
            Directory.CreateDirectory(m_szFolder);
            // The assembly holding Form1 is copied under the expected executable name, so the
            // program runs from the run folder, where LogText later looks for its LogFiles.
            File.Copy(typeof(Form1).Assembly.Location, Path.Combine(m_szFolder, "LanleRen.exe"));
            // With null settings no Settings.XML is written, so the program starts as it does when
            // that file is absent.
            if (szSettings != null)
            {
                File.WriteAllText(Path.Combine(m_szFolder, "Settings.XML"), szSettings);
            }

            ProcessStartInfo objStart = new ProcessStartInfo("mono", "LanleRen.exe");
            objStart.WorkingDirectory = m_szFolder;
            objStart.UseShellExecute = false;
            // Mono's IO mapping makes path lookups ignore case and backslashes, so Windows-style
            // paths used by the program resolve on this file system.
            objStart.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (bSerialPair)
            {
                // The path is resolved from the test binary's folder, four levels up, so it
                // depends on the build output layout.
                string szPairScript = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/serial/pair.sh");
                ProcessStartInfo objPair = new ProcessStartInfo("bash", "\"" + szPairScript + "\" \"" + m_szFolder + "\"");
                objPair.UseShellExecute = false;
                objPair.RedirectStandardOutput = true;
                using (Process objPairProcess = Process.Start(objPair))
                {
                    // The script's first output line must be a process id; int.Parse throws on
                    // anything else, failing the run before the program starts. WaitForExit waits
                    // only for the script, while the process it named keeps running until Dispose.
                    m_iSerialPairID = int.Parse(objPairProcess.StandardOutput.ReadLine());
                    objPairProcess.WaitForExit();
                }
                // Set before Process.Start because a child's environment is fixed at launch; the
                // dynamic loader then loads this library from the run folder into mono.
                objStart.EnvironmentVariables["LD_PRELOAD"] = Path.Combine(m_szFolder, "modemlines.so");
            }
            m_objProcess = Process.Start(objStart);
        }

        //-----------------------------------------------------------------------
        public string LogText
        {
            get
            {
                // The file name is today's date in yyyyMMdd form followed by LanleRen.Log.
                string szFile = Path.Combine(m_szFolder, "LogFiles", DateTime.Now.ToString("yyyyMMdd") + "LanleRen.Log");
                // A missing file gives empty text, so log checks polled through WaitFor keep
                // waiting instead of throwing.
                if (!File.Exists(szFile))
                {
                    return string.Empty;
                }
                // Sharing ReadWrite and Delete lets this read succeed while the program still
                // holds the log open for writing.
                using (FileStream objStream = new FileStream(szFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                {
                    return new StreamReader(objStream).ReadToEnd();
                }
            }
        }

        //-----------------------------------------------------------------------
        public static bool WaitFor(Func<bool> objCondition, int iSeconds = 20)
        {
            // The condition is tried before the deadline, so it runs at least once even with
            // iSeconds 0, and a true result returns at once. After the deadline it returns false
            // rather than throwing, leaving callers to assert. At 100 ms a try, a 20 s wait makes
            // about 200 tries.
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
            // The TcpClient constructor connects at once. A refusal while the program is still
            // opening its port throws SocketException, which counts as not yet. The WaitFor result
            // is ignored because objClient stays null on failure, and the assert catches that.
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
            // Writes STX, the UTF-8 text, then the caller's end byte in one call; with text "A"
            // and cEnd 4 the bytes are 02 41 04.
            byte[] arrPacket = Encoding.UTF8.GetBytes("\u0002" + szText + cEnd);
            objStream.Write(arrPacket, 0, arrPacket.Length);
        }

        //-----------------------------------------------------------------------
        public static string ReadPacket(Stream objStream, char cEnd)
        {
            StringBuilder objReply = new StringBuilder();
            // Only streams that can time out get the 20 s limit. A FileStream on a terminal blocks
            // instead, so callers reading one bound the wait themselves.
            if (objStream.CanTimeout)
            {
                objStream.ReadTimeout = 20000;
            }
            try
            {
                int iByte;
                // Each byte becomes one char, so only single-byte text reads back as sent; the end
                // byte itself is not kept.
                while ((iByte = objStream.ReadByte()) != -1 && iByte != cEnd)
                {
                    objReply.Append((char)iByte);
                }
                // Leading STX bytes are trimmed, so STX "ok" EOT gives "ok". End of stream before
                // the end byte gives null, and so does a read timeout, which surfaces as
                // IOException.
                return iByte == cEnd ? objReply.ToString().TrimStart('\u0002') : null;
            }
            catch (IOException)
            {
                return null;
            }
        }

        //-----------------------------------------------------------------------
        [StructLayout(LayoutKind.Sequential, Size = 192)]
        private struct XClientMessageEvent
        {
            public int type;
            public IntPtr serial;
            public int send_event;
            public IntPtr display;
            public IntPtr window;
            public IntPtr message_type;
            public int format;
            public IntPtr data0;
        }

        [DllImport("libX11.so.6")] private static extern IntPtr XOpenDisplay(IntPtr pDisplayName);
        [DllImport("libX11.so.6")] private static extern IntPtr XDefaultRootWindow(IntPtr pDisplay);
        [DllImport("libX11.so.6")] private static extern int XQueryTree(IntPtr pDisplay, IntPtr pWindow, out IntPtr pRoot, out IntPtr pParent, out IntPtr pChildren, out int iChildren);
        [DllImport("libX11.so.6")] private static extern int XFetchName(IntPtr pDisplay, IntPtr pWindow, out IntPtr pName);
        [DllImport("libX11.so.6")] private static extern IntPtr XInternAtom(IntPtr pDisplay, string szName, bool bOnlyIfExists);
        [DllImport("libX11.so.6")] private static extern int XSendEvent(IntPtr pDisplay, IntPtr pWindow, bool bPropagate, IntPtr pEventMask, ref XClientMessageEvent objEvent);
        [DllImport("libX11.so.6")] private static extern int XFlush(IntPtr pDisplay);
        [DllImport("libX11.so.6")] private static extern int XFree(IntPtr pData);
        [DllImport("libX11.so.6")] private static extern int XCloseDisplay(IntPtr pDisplay);

        /// <summary>
        /// Asks the top-level window of that name to close, as a window manager's close button
        /// does: a WM_PROTOCOLS client message holding WM_DELETE_WINDOW. False when no such window.
        /// </summary>
        public static bool CloseWindow(string szTitle)
        {
            // A null name opens the display given by the DISPLAY environment variable.
            IntPtr pDisplay = XOpenDisplay(IntPtr.Zero);
            IntPtr pRoot, pParent, pChildren, pName;
            int iChildren;
            IntPtr pWindow = IntPtr.Zero;
            // Only direct children of the root window are searched, and the loop stops at the
            // first one whose WM_NAME equals the title exactly.
            XQueryTree(pDisplay, XDefaultRootWindow(pDisplay), out pRoot, out pParent, out pChildren, out iChildren);
            for (int i = 0; i < iChildren && pWindow == IntPtr.Zero; i++)
            {
                IntPtr pChild = Marshal.ReadIntPtr(pChildren, i * IntPtr.Size);
                if (XFetchName(pDisplay, pChild, out pName) != 0 && pName != IntPtr.Zero)
                {
                    pWindow = Marshal.PtrToStringAnsi(pName) == szTitle ? pChild : IntPtr.Zero;
                    XFree(pName);
                }
            }
            // The child list and each fetched name are Xlib allocations, so each is released with
            // XFree.
            XFree(pChildren);
            if (pWindow != IntPtr.Zero)
            {
                XClientMessageEvent objEvent = new XClientMessageEvent();
                objEvent.type = 33; // ClientMessage
                objEvent.window = pWindow;
                objEvent.message_type = XInternAtom(pDisplay, "WM_PROTOCOLS", false);
                objEvent.format = 32;
                objEvent.data0 = XInternAtom(pDisplay, "WM_DELETE_WINDOW", false);
                // With an empty event mask, the event goes to the client that created the window,
                // which is the program itself.
                XSendEvent(pDisplay, pWindow, false, IntPtr.Zero, ref objEvent);
                XFlush(pDisplay);
            }
            XCloseDisplay(pDisplay);
            // True means the message was sent, not that the program acted on it; callers retry
            // through WaitFor until the window exists.
            return pWindow != IntPtr.Zero;
        }

        //-----------------------------------------------------------------------
        public void Dispose()
        {
            // Each step has its own catch, so one failure does not skip the rest, such as Kill on
            // a process that has already exited. The program is stopped before the folder is
            // deleted, so it no longer holds files there.
            try
            {
                m_objProcess.Kill();
                m_objProcess.WaitForExit(5000);
            }
            catch (Exception) { }
            try
            {
                if (m_iSerialPairID != 0)
                {
                    Process.GetProcessById(m_iSerialPairID).Kill();
                }
            }
            catch (Exception) { }
            try
            {
                Directory.Delete(m_szFolder, true);
            }
            catch (Exception) { }
        }
    }

    //-----------------------------------------------------------------------
    /// <summary>
    /// The test in the PMS's place: a listener on a loopback port that takes the program's link.
    /// </summary>
    internal sealed class FakePms : IDisposable
    {
        private readonly TcpListener m_objListener;
        private TcpClient m_objLink;

        public FakePms(int iPort)
        {
            m_objListener = new TcpListener(IPAddress.Loopback, iPort);
            // ReuseAddress lets the fixed port be bound again right after an earlier test's
            // listener has closed.
            m_objListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            // The listener starts in the constructor, so creating FakePms before ProgramRun means
            // the program's first connect finds it.
            m_objListener.Start();
        }

        public NetworkStream WaitForLink()
        {
            // Pending is polled so that AcceptTcpClient runs only once a connection is waiting. If
            // none arrives within 20 s, the assert fails instead of the test blocking.
            Assert.True(ProgramRun.WaitFor(() => m_objListener.Pending()));
            m_objLink = m_objListener.AcceptTcpClient();
            return m_objLink.GetStream();
        }

        public void Dispose()
        {
            // Only the last accepted link is kept, so only that one is closed here.
            if (m_objLink != null)
            {
                m_objLink.Close();
            }
            m_objListener.Stop();
        }
    }
}
