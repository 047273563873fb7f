/*
 * Runs the Windows Forms app with Form1 only when the named mutex "LanleRen" can be taken at once.
 * A second launch therefore exits quietly, and the mutex is closed on exit.
 */
using System;
using System.Windows.Forms;

namespace LanleRen {
    //-----------------------------------------------------------------------
    static class Program {
        //-----------------------------------------------------------------------
        [STAThread]
        static void Main() {
            System.Threading.Mutex mutex = new System.Threading.Mutex(false, "LanleRen");
            try {
                // A zero timeout makes WaitOne return at once, without waiting.
                if (mutex.WaitOne(0, false)) {
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);
                    Application.Run(new Form1());
                } 
            } finally {
                if (mutex != null) {
                    mutex.Close();
                    mutex = null;
                }
            }    
        }
    }

}
