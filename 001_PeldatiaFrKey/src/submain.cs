/*
 * Initializes resources, checks a per-user registry counter that can trigger a registration dialog
 * or end startup, then runs the main form.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace Peldatia.FrKey
{
    internal static class submain
    {
        [STAThread]
        public static void Main()
        {
            FrResource.Initialize();
            // Startup continues only when CheckRunOnce returns -1.
            if (SystemCtrl.CheckRunOnce(null, FrResource.GetText("Frkey.Title") + "德语助手  ") == -1)
            {
                // Math.Max clamps the count at 0. Example: a stored 51 gives 50.
                int num = Math.Max(0, checked(Conversions.ToInteger(SystemCtrl.RegReadData_User("Software\\Francophonie\\Dehelper\\Customer Info", "TimesLeft3", (object)"51")) - 1));
                // The counter is written back only below 20, so a stored 51 is never decremented.
                if (num < 20)
                {
                    SystemCtrl.RegWriteData_User("Software\\Francophonie\\Dehelper\\Customer Info", "TimesLeft3", (object)num);
                    new frmREG().ShowDialog();
                }
                // Runs after any dialog closes, so the dialog still appears when the count reaches
                // 0.
                if (num < 1)
                    return;
                if (Environment.OSVersion.Platform == PlatformID.Win32Windows)
                    Interaction.MsgBox("本程序仅支持Windows 2000以上系统", MsgBoxStyle.Exclamation, "德语助手  ");
                else
                    System.Windows.Forms.Application.Run(new FrmFrkey());
            }
        }
    }
}
