/*
 * Shuts the workbook down on close and provides two string helpers. Before closing, it disposes
 * timers and aborts threads held by EPC data entries and worksheet schedules, stops the readers
 * enabled in settings, and releases the watcher reference and the manager. The helpers check for
 * hex text and turn text into underscore-separated hex bytes.
 */
using System;
using System.Windows.Forms;
using Impinj.OctaneSdk;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using NurApiDotNet;
using System.Management;
using System.Security.Cryptography;
using System.Security.Permissions;
using System.Text;
using Microsoft.Office.Tools.Excel;
using Excel = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
namespace SynoLin
{
    [StartupObject(0)]
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        /// <summary>
        /// Each reader is stopped only when GetBoolValue returns true for its key, with its default
        /// setting passed in. Readers whose flag is off are not touched.
        /// </summary>
        private void StopReaders2()
        {
            if (this._clientUtil.GetBoolValue("Alien", Properties.Settings.Default.Alien))
            {
                this._alien.Stop();
            }
            if (this._clientUtil.GetBoolValue("DAG", Properties.Settings.Default.DAG))
            {
                this._dag.Stop();
            }
            if (this._clientUtil.GetBoolValue("Impinj", Properties.Settings.Default.Impinj))
            {
                this._impinj.Stop();
            }
            // UR30 is stopped only when it is enabled and not in trigger mode. It uses StopPolling
            // rather than Stop.
            if (this._clientUtil.GetBoolValue("UR30", Properties.Settings.Default.UR30) && !this._clientUtil.GetBoolValue("UR30Trigger", Properties.Settings.Default.UR30Trigger))
            {
                ((UR30)this._ur30).StopPolling();
            }
            if (this._clientUtil.GetBoolValue("MASPRO", Properties.Settings.Default.MASPRO))
            {
                this._maspro.Stop();
            }
            if (this._clientUtil.GetBoolValue("ATM2000", Properties.Settings.Default.ATM2000))
            {
                this._atm2000.Stop();
            }
            if (this._clientUtil.GetBoolValue("A312", Properties.Settings.Default.A312))
            {
                this._a312.Stop();
            }
            if (this._clientUtil.GetBoolValue("UTRSUN", Properties.Settings.Default.UTRSUN))
            {
                this._utrsun.Stop();
            }
            if (this._clientUtil.GetBoolValue("TR3", Properties.Settings.Default.TR3))
            {
                this._tr3.Stop();
            }
        }

        /// <summary>
        /// Entries may lack a timer or thread, hence the null checks.
        /// </summary>
        private void ThisWorkbook_BeforeClose(ref bool Cancel)
        {
            foreach (var arr in _epcDataWorkDic)
            {
                if (arr.Value.timer != null)
                {
                    arr.Value.timer.Dispose();
                }
                if (arr.Value.thread != null)
                {
                    arr.Value.thread.Abort();
                }
            }

            _WorksheetSheduleArray.ForEach(w =>
            {
                if (w.thread != null)
                    w.thread.Abort();
                if (w.timer != null)
                    w.timer.Dispose();
            });
            // The readers are stopped only after every EPC and schedule thread has been aborted.
            StopReaders2();
            _objWatcher = null;
            manager.Dispose();
        }

        /// <summary>
        /// Uri.IsHexDigit accepts 0-9, a-f and A-F, so "1aF" gives true and "1g" gives false. Null
        /// or empty input gives false.
        /// </summary>
        private bool IsHexString(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return false;
            }
            string str = s;
            for (int i = 0; i < str.Length; i++)
            {
                if (!Uri.IsHexDigit(str[i]))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Whitespace-only input gives "". Otherwise the untrimmed text is encoded, so "AB" becomes
        /// bytes 41 and 42, then "41-42", then "_41_42", and " A" gives "_20_41".
        /// </summary>
        private string GetZPLBinaryString(string data)
        {
            if (data.Trim().Length == 0)
            {
                return "";
            }
            return $"_{BitConverter.ToString(Encoding.UTF8.GetBytes(data)).Replace("-", "_")}";
        }
    }
}
