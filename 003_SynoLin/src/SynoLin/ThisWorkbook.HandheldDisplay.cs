/*
 * Sends a tag id plus up to two cell texts from one worksheet row to whichever handheld device
 * object raised the call. The method compares the sender against each device field in turn. On the
 * first match it reads that device's two column numbers through _clientUtil.GetIntValue, passing a
 * stored setting as the default. It then reads the displayed text of each cell whose column number
 * is above zero and calls that device's SendDataEx once. A blank tag id, or a sender that matches
 * no field, sends nothing and raises no error.
 */
using System;
using Microsoft.Office.Tools.Excel;
using Excel = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;
using System.Windows.Forms;

namespace SynoLin
{
    public partial class ThisWorkbook
    {
        /// <summary>
        /// The sender picks the branch, and row is the 1-based worksheet row holding the tag. Excel
        /// cell indexes start at 1, so a configured column of 0 or less means that display line is
        /// left empty rather than read.
        /// </summary>
        private void SendDispInfo(object sender, Excel.Worksheet sheet, String tagid, int row)
        {
            // Both strings start empty so SendDataEx always gets two display arguments, even when
            // one or both columns are switched off.
            string disp1 = "";
            string disp2 = "";
            // A tag id that is empty or only whitespace sends nothing at all. A padded id such as
            // "  A1B2 " goes out as "A1B2" because each send trims it again.
            if (tagid.Trim().Length > 0)
            {
                // Branches are tried in order and only the first match sends, so each call
                // produces at most one SendDataEx. A sender equal to none of the fields falls
                // through every else-if and the method returns silently.
                if (sender.Equals(_at870))
                {
                    // The column number is looked up under a string key, with the stored setting
                    // passed as the second argument. It is fetched here for the test and again on
                    // the next line for the read, not kept in a local.
                    if (_clientUtil.GetIntValue("AT870Disp1", Properties.Settings.Default.AT870Disp1) > 0)
                    {
                        // Text returns the cell as Excel displays it, formatting included, not the
                        // raw Value. For example, with row 12 and a column setting of 5, disp1
                        // becomes the shown text of cell E12.
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("AT870Disp1", Properties.Settings.Default.AT870Disp1)].Text.ToString();
                    }
                    // The second column is checked on its own, so disp2 can be filled while disp1
                    // stays empty, or the other way round.
                    if (_clientUtil.GetIntValue("AT870Disp2", Properties.Settings.Default.AT870Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("AT870Disp2", Properties.Settings.Default.AT870Disp2)].Text.ToString();
                    }
                    // Trimming here matches the check above, so the device never receives
                    // surrounding spaces.
                    _at870.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_pana))
                {
                    // This branch follows the same two-column pattern, using its own key strings
                    // and setting properties. The key passed to GetIntValue and the setting used
                    // as its default must name the same display slot, or the lookup and its
                    // fallback disagree.
                    if (_clientUtil.GetIntValue("H300Disp1", Properties.Settings.Default.H300Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("H300Disp1", Properties.Settings.Default.H300Disp1 )].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("H300Disp2", Properties.Settings.Default.H300Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("H300Disp2", Properties.Settings.Default.H300Disp2)].Text.ToString();
                    }
                    // Only this device is sent to. The other device objects are not touched even
                    // when they are also present.
                    _pana.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_iu9061))
                {
                    // As in every branch, the column used for the read is the value returned by
                    // this second GetIntValue call, not the one tested.
                    if (_clientUtil.GetIntValue("IU9061Disp1", Properties.Settings.Default.IU9061Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("IU9061Disp1", Properties.Settings.Default.IU9061Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("IU9061Disp2", Properties.Settings.Default.IU9061Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("IU9061Disp2", Properties.Settings.Default.IU9061Disp2)].Text.ToString();
                    }
                    // The display strings sent are whatever the cells show at call time. A cell
                    // that is blank or out of the used range yields an empty string.
                    _iu9061.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_morphic))
                {
                    if (_clientUtil.GetIntValue("MorphicDisp1", Properties.Settings.Default.MorphicDisp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("MorphicDisp1", Properties.Settings.Default.MorphicDisp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("MorphicDisp2", Properties.Settings.Default.MorphicDisp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("MorphicDisp2", Properties.Settings.Default.MorphicDisp2)].Text.ToString();
                    }
                    _morphic.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_dtx8))
                {
                    // Worked case: a display 1 setting of 0 and a display 2 setting of 3 on row 7
                    // call SendDataEx(trimmed id, "", text of C7).
                    if (_clientUtil.GetIntValue("DTX8Disp1", Properties.Settings.Default.DTX8Disp1 ) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("DTX8Disp1", Properties.Settings.Default.DTX8Disp1 )].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("DTX8Disp2", Properties.Settings.Default.DTX8Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("DTX8Disp2", Properties.Settings.Default.DTX8Disp2 )].Text.ToString();
                    }
                    // Each branch sets disp1 and disp2 only inside its own block, so values can
                    // never carry over from another device's columns.
                    _dtx8.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_denso))
                {
                    if (_clientUtil.GetIntValue("DENSODisp1", Properties.Settings.Default.DENSODisp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("DENSODisp1", Properties.Settings.Default.DENSODisp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("DENSODisp2", Properties.Settings.Default.DENSODisp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("DENSODisp2", Properties.Settings.Default.DENSODisp2)].Text.ToString();
                    }
                    // Each device has separate settings, so two devices reading the same row may
                    // show different columns.
                    _denso.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_android))
                {
                    if (_clientUtil.GetIntValue("AndroidDisp1", Properties.Settings.Default.AndroidDisp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("AndroidDisp1", Properties.Settings.Default.AndroidDisp1 )].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("AndroidDisp2", Properties.Settings.Default.AndroidDisp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("AndroidDisp2", Properties.Settings.Default.AndroidDisp2 )].Text.ToString();
                    }
                    // The call is made even when both display strings are empty; the device then
                    // receives only the tag id with two blanks.
                    _android.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_ats100))
                {
                    if (_clientUtil.GetIntValue("ATS100Disp1", Properties.Settings.Default.ATS100Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("ATS100Disp1", Properties.Settings.Default.ATS100Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("ATS100Disp2", Properties.Settings.Default.ATS100Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("ATS100Disp2", Properties.Settings.Default.ATS100Disp2)].Text.ToString();
                    }
                    // Column settings are not checked against the sheet's width. A value above
                    // zero is used exactly as returned.
                    _ats100.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_sp1))
                {
                    if (_clientUtil.GetIntValue("SP1Disp1", Properties.Settings.Default.SP1Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("SP1Disp1", Properties.Settings.Default.SP1Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("SP1Disp2", Properties.Settings.Default.SP1Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("SP1Disp2", Properties.Settings.Default.SP1Disp2)].Text.ToString();
                    }
                    // Nothing is returned or checked after SendDataEx; what the device does with
                    // the strings is left to that object.
                    _sp1.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_rfd2000))
                {
                    if (_clientUtil.GetIntValue("RFD2000Disp1", Properties.Settings.Default.RFD2000Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("RFD2000Disp1", Properties.Settings.Default.RFD2000Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("RFD2000Disp2", Properties.Settings.Default.RFD2000Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("RFD2000Disp2", Properties.Settings.Default.RFD2000Disp2)].Text.ToString();
                    }
                    // Branch order matters only if two device fields could be equal to the same
                    // sender, because the earlier test then wins.
                    _rfd2000.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_rfd8500))
                {
                    if (_clientUtil.GetIntValue("RFD8500Disp1", Properties.Settings.Default.RFD8500Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("RFD8500Disp1", Properties.Settings.Default.RFD8500Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("RFD8500Disp2", Properties.Settings.Default.RFD8500Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("RFD8500Disp2", Properties.Settings.Default.RFD8500Disp2)].Text.ToString();
                    }
                    // The same trim, read and send sequence runs here, using this device's own
                    // pair of keys.
                    _rfd8500.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_a811))
                {
                    if (_clientUtil.GetIntValue("a811Disp1", Properties.Settings.Default.a811Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("a811Disp1", Properties.Settings.Default.a811Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("a811Disp2", Properties.Settings.Default.a811Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("a811Disp2", Properties.Settings.Default.a811Disp2)].Text.ToString();
                    }
                    // The key strings for this device start with a lowercase letter, matching the
                    // setting property names exactly.
                    _a811.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_rfr900))
                {
                    if (_clientUtil.GetIntValue("RFR900Disp1", Properties.Settings.Default.RFR900Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("RFR900Disp1", Properties.Settings.Default.RFR900Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("RFR900Disp2", Properties.Settings.Default.RFR900Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("RFR900Disp2", Properties.Settings.Default.RFR900Disp2)].Text.ToString();
                    }
                    // Adding a device means adding another else-if with its own field, two keys
                    // and two settings. Without it, that device's calls are silently ignored.
                    _rfr900.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_mc3330r))
                {
                    if (_clientUtil.GetIntValue("MC3330RDisp1", Properties.Settings.Default.MC3330RDisp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("MC3330RDisp1", Properties.Settings.Default.MC3330RDisp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("MC3330RDisp2", Properties.Settings.Default.MC3330RDisp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("MC3330RDisp2", Properties.Settings.Default.MC3330RDisp2)].Text.ToString();
                    }
                    // A column setting that is negative is treated like zero, because only values
                    // above zero are read.
                    _mc3330r.SendDataEx(tagid.Trim(), disp1, disp2);
                }
                else if (sender.Equals(_kdc470))
                {
                    if (_clientUtil.GetIntValue("KDC470Disp1", Properties.Settings.Default.KDC470Disp1) > 0)
                    {
                        disp1 = sheet.Cells[row, _clientUtil.GetIntValue("KDC470Disp1", Properties.Settings.Default.KDC470Disp1)].Text.ToString();
                    }
                    if (_clientUtil.GetIntValue("KDC470Disp2", Properties.Settings.Default.KDC470Disp2) > 0)
                    {
                        disp2 = sheet.Cells[row, _clientUtil.GetIntValue("KDC470Disp2", Properties.Settings.Default.KDC470Disp2)].Text.ToString();
                    }
                    // This is the last branch and there is no final else, so an unmatched sender
                    // ends the method with nothing sent.
                    _kdc470.SendDataEx(tagid.Trim(), disp1, disp2);
                }
            }
        }
    }
}
