using System.IO;

namespace LanleRen
{
	/// <summary>
	/// A rolling sequence number kept in NextNo.txt under the application path. The file always
	/// holds the next number to hand out.
	/// </summary>
	public class SequenceNo
	{
        private static object _objLock = new object();

        /// <summary>
        /// Returns the current number and stores the next one. For example, a file holding 41
        /// returns 41 and writes 42. The lock covers callers in this process only.
        /// </summary>
        public static int NextNo(string szAppPath)
        {
            int iNextNo = 0;

            lock (_objLock)
            {
                // Plain concatenation, so szAppPath must end with a path separator.
                string szFilename = szAppPath + "NextNo.txt";

                // open the file
                if (Utilities.FileExists(szFilename))
                {
                    StreamReader objStreamReader = Utilities.OpenFileStreamReader(szFilename);
                    if (objStreamReader != null)
                    {
                        string szData = objStreamReader.ReadLine();
                        iNextNo = Utilities.StringToInt(szData);
                        // Zero, a negative number, bad text or an empty file restarts at 1.
                        if (iNextNo < 1)
                        {
                            iNextNo = 1;
                        }

                        Utilities.CloseStreamReader(ref objStreamReader);
                    }
                }
                else
                {
                    // if file does not exist
                    iNextNo = 1;
                }

                // An existing file that cannot be opened leaves iNextNo at 0, so nothing is written
                // and 0 is returned.
                if (iNextNo > 0)
                {
                    StreamWriter objStreamWriter = Utilities.OpenStreamWriter(ref szFilename, false, false);
                    if (objStreamWriter != null)
                    {
                        // keep within limits
                        if (iNextNo >= 999999)
                        {
                            iNextNo = 0;
                        }

                        objStreamWriter.WriteLine(iNextNo + 1);

                        Utilities.CloseStreamWriter(ref objStreamWriter);
                    }
                }
            }

            return iNextNo;
        }



    }
}
