/*
 * Every parser first passes its input through StringtoString, so null is treated like empty text,
 * then trims it and reads it with the invariant culture. Each file helper wraps its System.IO call
 * in try/catch so failures are swallowed. The ref-taking close methods also clear the caller's
 * variable.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace LanleRen
{
    /// <summary>
    /// Conversion and file helpers shared by the settings, the message decoder, the sequence
    /// number and the log. Text that does not parse gives 0, false or an empty string, and a file
    /// that cannot be opened gives null.
    /// </summary>
    public static class Utilities
    {
        //-----------------------------------------------------------------------
        public static int StringToInt(string szData)
        {
            int iResult;
            // Integer style allows a leading sign but no decimal point or group separator: " 7 "
            // gives 7, "-3" gives -3, while "1.5", "1,000" and an out-of-range "99999999999" all
            // give 0.
            return int.TryParse(StringtoString(szData).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out iResult) ? iResult : 0;
        }

        //-----------------------------------------------------------------------
        public static long StringToLong(string szData)
        {
            long lResult;
            // Same rules as StringToInt over the long range, so "99999999999" parses here.
            return long.TryParse(StringtoString(szData).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out lResult) ? lResult : 0;
        }

        //-----------------------------------------------------------------------
        public static double StringToDouble(string szData)
        {
            double dResult;
            // Float style accepts a decimal point and an exponent but not group separators: "25.5"
            // gives 25.5, "1e2" gives 100, and "1,000" or "25,5" gives 0.
            return double.TryParse(StringtoString(szData).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out dResult) ? dResult : 0;
        }

        //-----------------------------------------------------------------------
        public static bool StringToBool(string szData)
        {
            bool bResult;
            // bool.TryParse accepts "true" or "false" in any letter case; "1", "yes" and empty
            // text all give false.
            return bool.TryParse(StringtoString(szData).Trim(), out bResult) && bResult;
        }

        //-----------------------------------------------------------------------
        public static string StringtoString(string szData)
        {
            return szData == null ? string.Empty : szData;
        }

        //-----------------------------------------------------------------------
        public static string ConvertByteArrayToString(byte[] arrBytes)
        {
            // Decodes with Encoding.Default, so the characters produced depend on the platform's
            // default encoding.
            return arrBytes == null ? string.Empty : Encoding.Default.GetString(arrBytes);
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// The date part of dtDate with the time of day from szTime, such as "18:00:59". A time
        /// that does not parse gives the start of that day.
        /// </summary>
        public static DateTime MakeDateFromTimeString(DateTime dtDate, string szTime)
        {
            TimeSpan tsTime;
            // Without a format, a bare number parses as days: "7" adds seven days, not seven
            // hours. "25:00" fails, because the hours are out of range, and gives midnight.
            if (!TimeSpan.TryParse(StringtoString(szTime).Trim(), CultureInfo.InvariantCulture, out tsTime))
            {
                tsTime = TimeSpan.Zero;
            }
            // .Date drops any time already in dtDate before the parsed time is added.
            return dtDate.Date + tsTime;
        }

        //-----------------------------------------------------------------------
        public static bool FileExists(string szFileName)
        {
            return File.Exists(szFileName);
        }

        //-----------------------------------------------------------------------
        public static void CreateFolder(string szFolder)
        {
            try
            {
                // An existing folder is not an error; any other failure is swallowed and leaves
                // the folder missing.
                Directory.CreateDirectory(szFolder);
            }
            catch (Exception) { }
        }

        //-----------------------------------------------------------------------
        /// <summary>
        /// Deletes the files in szFolder matching szMask whose last write is more than iDays days
        /// ago. A file that cannot be deleted is left.
        /// </summary>
        public static void DeleteFilesFromFolder(string szFolder, string szMask, int iDays)
        {
            // The cutoff is computed once before the scan. With iDays 30 it falls 30 days before
            // now; with 0, every matching file last written before this moment is deleted.
            DateTime dtOldest = DateTime.Now.AddDays(-iDays);
            try
            {
                // Only the top level of the folder is searched. A missing folder throws here, is
                // caught by the outer handler, and nothing is deleted.
                foreach (string szFile in Directory.GetFiles(szFolder, szMask))
                {
                    try
                    {
                        if (File.GetLastWriteTime(szFile) < dtOldest)
                        {
                            File.Delete(szFile);
                        }
                    }
                    catch (Exception) { }
                }
            }
            catch (Exception) { }
        }

        //-----------------------------------------------------------------------
        public static StreamReader OpenFileStreamReader(string szFileName)
        {
            try
            {
                // Any open failure, such as a missing file, returns null, so callers must check
                // before reading.
                return new StreamReader(szFileName);
            }
            catch (Exception)
            {
                return null;
            }
        }

        //-----------------------------------------------------------------------
        public static void CloseStreamReader(ref StreamReader objStreamReader)
        {
            if (objStreamReader != null)
            {
                // The variable is passed by ref and cleared, so calling this twice on the same
                // variable is harmless.
                objStreamReader.Close();
                objStreamReader = null;
            }
        }

        //-----------------------------------------------------------------------
        public static StreamWriter OpenStreamWriter(ref string szFileName, bool bAppend, bool bAutoFlush)
        {
            return OpenStreamWriter(ref szFileName, bAppend, bAutoFlush, Encoding.Default);
        }

        //-----------------------------------------------------------------------
        public static StreamWriter OpenStreamWriter(ref string szFileName, bool bAppend, bool bAutoFlush, Encoding objEncoding)
        {
            try
            {
                // With bAppend false, an existing file is overwritten from the start.
                StreamWriter objStreamWriter = new StreamWriter(szFileName, bAppend, objEncoding);
                // With bAutoFlush true, every write reaches the file at once, so a line is not
                // lost if the program ends before Close.
                objStreamWriter.AutoFlush = bAutoFlush;
                return objStreamWriter;
            }
            catch (Exception)
            {
                return null;
            }
        }

        //-----------------------------------------------------------------------
        public static void CloseStreamWriter(ref StreamWriter objStreamWriter)
        {
            if (objStreamWriter != null)
            {
                objStreamWriter.Close();
                objStreamWriter = null;
            }
        }
    }
}
