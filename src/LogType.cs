/*
 * Appends timestamped lines to one file per day and log type in a LogFiles folder under a given
 * application path, and prunes old files. A static Hashtable maps each eLogType to a file-name
 * suffix and is filled lazily by InitLogFiles. Log checks its arguments, captures the time and
 * hands off to LogFileItem under a static lock, and LogFileItem builds the file name and line.
 * Write failures are swallowed, so the line is lost.
 */
using System;
using System.Collections;
using System.Text;
using System.IO;

namespace LanleRen {
    public class LogType {
        /// <summary>
        /// eNONE has no file entry, and Log ignores it.
        /// </summary>
        public enum eLogType : byte {
            eNONE,
            eLanleRen
        }

        public LogType() {
            InitLogFiles();
        }

        public static string LogToIpAddress { get; set; } = string.Empty;

        
        //-----------------------------------------------------------------------
        private sealed class LogFileType {
            public eLogType m_eLogID { get; set; }
            private readonly string m_szFileName;
            public string FileName { get { return m_szFileName == null ? string.Empty : m_szFileName; } }
            //-----------------------------------------------------------------------
            public LogFileType(string szFileName, eLogType eLogfileType) {
                m_szFileName = szFileName;
                m_eLogID = eLogfileType;
            }
        }
        //-----------------------------------------------------------------------
        private static Hashtable m_arrLogFiles = new Hashtable();
        
        //-----------------------------------------------------------------------
        public static void ClearOldLogFiles(string szAppPath) {
            // Deletes this log's files matching "*LanleRen.Log" that were last written more than
            // 40 days ago.
            Utilities.CreateFolder(szAppPath + "LogFiles");
            InitLogFiles();

            // One delete pass runs per registered log type, using that type's suffix in the mask.
            foreach (DictionaryEntry objPair in m_arrLogFiles) {
                LogFileType objFileType = (LogFileType)objPair.Value;
                string szMask = "*" + objFileType.FileName + ".Log";
                Utilities.DeleteFilesFromFolder(szAppPath + "LogFiles\\", szMask, 40);
            }
        }


        //-----------------------------------------------------------------------
        private static string GetLogFileName(eLogType eLogFile) {
            LogFileType objFileType = null;

            InitLogFiles();

            // A type with no entry gives an empty suffix, so its file name is just the date plus
            // ".Log".
            if (m_arrLogFiles.ContainsKey(eLogFile)) {
                objFileType = (LogFileType)m_arrLogFiles[eLogFile];
            }
            if (objFileType != null) {
                return objFileType.FileName;
            }
            return string.Empty;

        }

        //-----------------------------------------------------------------------
        private static readonly object m_objLock = new object();

        //-----------------------------------------------------------------------
        private static void LogFileItem(string szAppPath, DateTime dtDate, string szMessage, eLogType eLogFile) {
            StreamWriter objFile = null;

            string szFileName = string.Empty;

            string szLine = string.Empty;
            int iThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            // For example, 5 March 2024 gives "20240305LanleRen.Log". The date is the
            // one captured when Log was called, not when the file is written.
            szFileName = dtDate.Year.ToString() + dtDate.Month.ToString().PadLeft(2, '0') + dtDate.Day.ToString().PadLeft(2, '0') + GetLogFileName(eLogFile) + ".Log";
            // Opens in append mode, so each call adds one line to the day's file. If the open
            // fails, for example because the folder is missing, the message is dropped.
            try {
                objFile = new StreamWriter(szAppPath + "LogFiles\\" + szFileName, true, Encoding.Default);
            } catch {
                objFile = null;
            }
            if (objFile != null) {
                using (objFile) {

                    szLine = szLine + dtDate.ToShortDateString() + "|";
                    // Milliseconds are padded to four digits, so 7 ms prints as "0007". A full
                    // line has the form date|HH:MM:SS.mmmm|thread|message.
                    szLine = szLine + dtDate.Hour.ToString().PadLeft(2, '0') + ":" + dtDate.Minute.ToString().PadLeft(2, '0') + ":" + dtDate.Second.ToString().PadLeft(2, '0') + "." + dtDate.Millisecond.ToString().PadLeft(4, '0') + "|";
                    // Thread ID 12 prints as "0000000012".
                    szLine = szLine + iThreadID.ToString().PadLeft(10, '0') + "|";
                    szLine = szLine + szMessage;

                    try {
                        objFile.WriteLine(szLine);
                    } catch (Exception) {

                    }
                }
            }


        }


        //-----------------------------------------------------------------------
        public static void Log(string szAppPath, eLogType eLogFile, string szMessage) {
            // Does nothing for eNONE or for a null or empty path or message.
            if (eLogFile != eLogType.eNONE) {
                if (szAppPath != null) {
                    if (szAppPath.Length > 0) {
                        if (szMessage != null) {
                            if (szMessage.Length > 0) {

                                DateTime dtDate = DateTime.Now;
                                // Each call opens and closes the file, so the static lock keeps
                                // concurrent writers from interleaving or colliding on the same
                                // file.
                                lock (m_objLock) {
                                    try {
                                        LogFileItem(szAppPath, dtDate, szMessage, eLogFile);
                                    } catch (Exception) {

                                    }
                                }
                            }
                        }
                    }
                }
            }

        }


        //-----------------------------------------------------------------------
        private static void AddLogFile(string szFileName, eLogType eType) {
            // A duplicate type is ignored and the first file name stays.
            if (!m_arrLogFiles.ContainsKey(eType)) {
                m_arrLogFiles.Add(eType, new LogFileType(szFileName, eType));
            }
        }


        //-----------------------------------------------------------------------
        public static void InitLogFiles() {
            // Registers only when the table is empty, so repeated calls add nothing.
            if (m_arrLogFiles.Count == 0) {
                AddLogFile("LanleRen", eLogType.eLanleRen);
            }
        }


    }


}
