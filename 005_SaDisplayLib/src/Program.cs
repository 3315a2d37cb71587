/*
 * Starts the Windows Forms app: it shows an SaDisplay form given a TestCommonSaParam and five
 * generated test traces, then runs the message loop until the form closes.
 */
using System;
using System.Windows.Forms;

namespace SaDisplayLib
{
    static class Program
    {
        /// <summary>
        ///  アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            SaDisplay form = new SaDisplay();
            form.Param = new TestCommonSaParam();
            for (int i=0; i<5; i++)
            {
                form.Add(TestCommonSaParam.CreateTestTraceParam());
            }
            Application.Run(form);
        }
    }
}
