/*
 * Event handlers for a settings dialog that checks its inputs, writes them as key-value pairs
 * through _clientUtil, and hides itself instead of closing. The save handler runs every check
 * first and returns at the first failure, so no key is written unless all checks pass. It then
 * sets each key in a single pass and calls SaveSetting once. The cancel button and a user close
 * only hide the form, so the control values stay for the next showing. Checkbox handlers enable or
 * disable the controls that depend on them, and many change handlers copy _afterSetting into
 * ChangeConnectSetting, which the cancel button resets to false.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Net;
using SynoLin.Properties;

namespace SynoLin
{
    public partial class SettingForm : Form
    {
        /// <summary>
        /// Cancel path: clears ChangeConnectSetting and hides without calling any SetConfig method
        /// or SaveSetting. Because the form is only hidden, the unsaved edits stay in the controls
        /// and are shown again next time, but they are not persisted.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            ChangeConnectSetting = false;
            Hide();
        }

        /// <summary>
        /// Save path. Checks run in a fixed order: the five command rows first, then the address
        /// fields. The first failure shows a warning, moves focus to the offending control and
        /// returns before any SetConfig call, so only one problem is reported per click and a
        /// half-written configuration cannot result.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            // A command row fails only when its checkbox is checked and its name is blank after
            // trimming. For example, "   " fails, while an unchecked row with an empty name passes
            // and is saved as it stands below.
            if (checkBoxButton1.Checked == true && textBoxButton1.Text.Trim().Length == 0)
            {
                MessageBox.Show(SynoLin.Properties.Resources.CommandButton2, SynoLin.Properties.Resources.CommandButton1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBoxButton1.Focus();
                return;
            }
            if (checkBoxButton2.Checked == true && textBoxButton2.Text.Trim().Length == 0)
            {
                MessageBox.Show(SynoLin.Properties.Resources.CommandButton2, SynoLin.Properties.Resources.CommandButton1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBoxButton2.Focus();
                return;
            }
            if (checkBoxButton3.Checked == true && textBoxButton3.Text.Trim().Length == 0)
            {
                MessageBox.Show(SynoLin.Properties.Resources.CommandButton2, SynoLin.Properties.Resources.CommandButton1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBoxButton3.Focus();
                return;
            }
            if (checkBoxButton4.Checked == true && textBoxButton4.Text.Trim().Length == 0)
            {
                MessageBox.Show(SynoLin.Properties.Resources.CommandButton2, SynoLin.Properties.Resources.CommandButton1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBoxButton4.Focus();
                return;
            }
            if (checkBoxButton5.Checked == true && textBoxButton5.Text.Trim().Length == 0)
            {
                MessageBox.Show(SynoLin.Properties.Resources.CommandButton2, SynoLin.Properties.Resources.CommandButton1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                textBoxButton5.Focus();
                return;
            }
            // wip is only an out target for the parse checks; the parsed address is thrown away,
            // and the text from the box is what gets stored further down.
            IPAddress wip;
            // An address is parsed when its section is enabled or its box holds any non-blank
            // text, so typed text must parse even while the checkbox is off. An empty box with an
            // unchecked checkbox is skipped. This check pairs checkBoxTELRIVIAPrinter with
            // textBoxSATOIPAddress, whose value is saved under SATOIP.
            if (checkBoxTELRIVIAPrinter.Checked == true || textBoxSATOIPAddress.Text.Trim().Length > 0)
            {
                if (IPAddress.TryParse(textBoxSATOIPAddress.Text, out wip) == false)
                {
                    MessageBox.Show(SynoLin.Properties.Resources.IPAddress2, SynoLin.Properties.Resources.IPAddress1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    textBoxSATOIPAddress.Focus();
                    return;
                }
            }
            // Same rule as above for textBoxImpinjIP, which is saved under ImpinjIP.
            if (checkBoxImpinj.Checked == true || textBoxImpinjIP.Text.Trim().Length > 0)
            {
                if (IPAddress.TryParse(textBoxImpinjIP.Text, out wip) == false)
                {
                    MessageBox.Show(SynoLin.Properties.Resources.IPAddress2, SynoLin.Properties.Resources.IPAddress1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    textBoxImpinjIP.Focus();
                    return;
                }
            }
            // Same rule for textBoxAlienIP, saved under AlienIP.
            if (checkBoxAlien.Checked == true || textBoxAlienIP.Text.Trim().Length > 0)
            {
                if (IPAddress.TryParse(textBoxAlienIP.Text, out wip) == false)
                {
                    MessageBox.Show(SynoLin.Properties.Resources.IPAddress2, SynoLin.Properties.Resources.IPAddress1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    textBoxAlienIP.Focus();
                    return;
                }
            }
            // This check is nested: the address is parsed only when checkBoxAndroid and
            // checkBoxAndroidWifi are both checked. Text on its own does not trigger it, and an
            // empty box with both boxes checked fails the parse.
            if (checkBoxAndroid.Checked == true)
            {
                if (checkBoxAndroidWifi.Checked == true)
                {
                    if (IPAddress.TryParse(textBoxAndroidWifiIP.Text, out wip) == false)
                    {
                        MessageBox.Show(SynoLin.Properties.Resources.IPAddress2, SynoLin.Properties.Resources.IPAddress1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        textBoxAndroidWifiIP.Focus();
                        return;
                    }
                }
            }
            // Same checkbox-or-text rule for textBoxOmronIP, whose value is saved under the V780IP
            // key.
            if (checkBoxOMRON.Checked == true || textBoxOmronIP.Text.Trim().Length > 0)
            {
                if (IPAddress.TryParse(textBoxOmronIP.Text, out wip) == false)
                {
                    MessageBox.Show(SynoLin.Properties.Resources.IPAddress2, SynoLin.Properties.Resources.IPAddress1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    textBoxOmronIP.Focus();
                    return;
                }
            }
            // Every check has passed from here on, and each control maps to one key. Replace
            // stores the inverse of checkBox1, so a checked box writes false and an unchecked one
            // writes true.
            _clientUtil.SetConfigBoolValue("Replace", !checkBox1.Checked);
            _clientUtil.SetConfigBoolValue("Duplicate", checkBox2.Checked);
            _clientUtil.SetConfigBoolValue("DuplicateIgnore", checkBoxDupIgnore.Checked);
            _clientUtil.SetConfigBoolValue("AutoCellWidth", checkBoxWidth.Checked);
            _clientUtil.SetConfigBoolValue("ExecMacro1", checkBoxMacro1.Checked);
            _clientUtil.SetConfigValue("ExecMacro1Name", comboBoxMacro1.Text);
            _clientUtil.SetConfigBoolValue("FindMsgBox", checkBox4.Checked);
            _clientUtil.SetConfigBoolValue("ExecMacro2", checkBoxMacro2.Checked);
            _clientUtil.SetConfigValue("ExecMacro2Name", comboBoxMacro2.Text);
            _clientUtil.SetConfigBoolValue("ExecMacro4", checkBoxMacro4.Checked);
            _clientUtil.SetConfigValue("ExecMacro4Name", comboBoxMacro4.Text);
            
            _clientUtil.SetConfigBoolValue("ChangeBackColor", checkBoxChangeBC.Checked);
            // The colour stored here is whatever button3 last put into label5.BackColor.
            _clientUtil.SetConfigColorValue("FillColor", label5.BackColor);
            _clientUtil.SetConfigBoolValue("InputTime", checkBoxTime.Checked);
            _clientUtil.SetConfigBoolValue("InputTimeReplace", radioButtonTime1.Checked);
            _clientUtil.SetConfigBoolValue("ExecMacro3", checkBoxMacro3.Checked);
            _clientUtil.SetConfigValue("ExecMacro3Name", comboBoxMacro3.Text);
            _clientUtil.SetConfigBoolValue("ExecMacro5", checkBoxMacro5.Checked);
            _clientUtil.SetConfigValue("ExecMacro5Name", comboBoxMacro5.Text);

            // The combo index is shifted up by one. Index 0 is stored as "1", index 2 as "3", and
            // no selection (-1) as "0".
            _clientUtil.SetConfigValue("StartSelect", (comboBoxStartUp.SelectedIndex + 1).ToString());

            _clientUtil.SetConfigBoolValue("Command1", checkBoxButton1.Checked);
            _clientUtil.SetConfigValue("Command1Name", textBoxButton1.Text);
            _clientUtil.SetConfigValue("Command1Macro", comboBoxButton1.Text);
            _clientUtil.SetConfigBoolValue("Command2", checkBoxButton2.Checked);
            _clientUtil.SetConfigValue("Command2Name", textBoxButton2.Text);
            _clientUtil.SetConfigValue("Command2Macro", comboBoxButton2.Text);
            _clientUtil.SetConfigBoolValue("Command3", checkBoxButton3.Checked);
            _clientUtil.SetConfigValue("Command3Name", textBoxButton3.Text);
            _clientUtil.SetConfigValue("Command3Macro", comboBoxButton3.Text);
            _clientUtil.SetConfigBoolValue("Command4", checkBoxButton4.Checked);
            _clientUtil.SetConfigValue("Command4Name", textBoxButton4.Text);
            _clientUtil.SetConfigValue("Command4Macro", comboBoxButton4.Text);
            _clientUtil.SetConfigBoolValue("Command5", checkBoxButton5.Checked);
            _clientUtil.SetConfigValue("Command5Name", textBoxButton5.Text);
            _clientUtil.SetConfigValue("Command5Macro", comboBoxButton5.Text);

            _clientUtil.SetConfigBoolValue("AT870", checkBoxAT870.Checked);
            // Port texts have every "COM" removed so that only the number is kept, e.g. "COM3"
            // becomes "3". Text without that prefix is stored unchanged, and an empty combo stores
            // "".
            _clientUtil.SetConfigValue("AT870Port", comboBox4.Text.Replace("COM", ""));
            // SelectedIndex is stored as a decimal string, so a combo with nothing selected writes
            // "-1". The same applies to every other index-based key below.
            _clientUtil.SetConfigValue("AT870Disp1", comboBox5.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("AT870Disp2", comboBox6.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("AT870Wifi", checkBoxAT870Wifi.Checked);
            // Address texts in this block are written trimmed, so leading or trailing spaces never
            // reach the stored value.
            _clientUtil.SetConfigValue("AT870WifiIP", textBoxAT870WifiIP.Text.Trim());

            _clientUtil.SetConfigBoolValue("Morphic", checkBoxMorphic.Checked);
            _clientUtil.SetConfigValue("MorphicPort", comboBox25.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("MorphicDisp1", comboBox24.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("MorphicDisp2", comboBox23.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("MorphicWifi", checkBoxWifiMorphic.Checked);
            _clientUtil.SetConfigValue("MorphicWifiIP", textBoxMorphicWifiIP.Text.Trim());

            _clientUtil.SetConfigBoolValue("KDC200", checkBoxKDC200.Checked);
            _clientUtil.SetConfigValue("KDC200Port", comboBox10.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("KDC200Disp1", comboBox9.SelectedIndex.ToString());            

            _clientUtil.SetConfigBoolValue("FeliCa", checkBoxFeliCa.Checked);
            _clientUtil.SetConfigBoolValue("FeliCaHash", checkBoxHash.Checked);
            // The key text is stored exactly as typed, with no trimming, whatever the state of
            // checkBoxHash.
            _clientUtil.SetConfigValue("FeliCaHashKey", textBoxHash.Text);

            _clientUtil.SetConfigBoolValue("MRFID", checkBoxMRFID.Checked);
            _clientUtil.SetConfigValue("MRFIDPort", comboBox14.Text.Replace("COM", ""));

            _clientUtil.SetConfigBoolValue("ACS", checkBoxACS.Checked);
            _clientUtil.SetConfigValue("ACRNDEF", comboBoxACRNDEF.SelectedIndex.ToString());
            _clientUtil.SetConfigBoolValue("ACRNDEFLock", checkBoxNDEFLock.Checked);
            _clientUtil.SetConfigBoolValue("ACSHash", checkBoxHashACS.Checked);
            _clientUtil.SetConfigValue("ACSHashKey", textBoxHashACS.Text);

            _clientUtil.SetConfigBoolValue("TOKIN", checkBoxTOKIN.Checked);
            _clientUtil.SetConfigValue("TOKINNDEF", comboBoxTOKINNDEF.SelectedIndex.ToString());
            _clientUtil.SetConfigBoolValue("TOKINNDEFLock", checkBoxTOKINNDEFLock.Checked);

            _clientUtil.SetConfigBoolValue("ASI4300", checkBoxASI4300.Checked);
            _clientUtil.SetConfigValue("ASI4300Port", comboBox13.Text.Replace("COM", ""));

            _clientUtil.SetConfigBoolValue("Impinj", checkBoxImpinj.Checked);
            _clientUtil.SetConfigValue("ImpinjIP", textBoxImpinjIP.Text.Trim());
            _clientUtil.SetConfigValue("ImpinjPow", comboBoxImpinjPow.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("ImpinjReaderMode", comboBoxImpinjReaderMode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("ImpinjSearchMode", comboBoxImpinjSearchMode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("ImpinjSession", comboBoxImpinjSession.SelectedIndex.ToString());
            // int.TryParse sets its out value to 0 when it fails, which is why 8 is assigned again
            // afterwards. For example, "abc" or "" gives 8, "16" gives 16, and "-3" is accepted
            // and stored as -3.
            int wp = 8;
            if (int.TryParse(textBoxImpinjTagPopulation.Text, out wp) == false) wp = 8;
            _clientUtil.SetConfigValue("ImpinjTagPopulation", wp.ToString());
            _clientUtil.SetConfigBoolValue("ImpinjFreq1", checkBoxImpinjFreq1.Checked);
            _clientUtil.SetConfigBoolValue("ImpinjFreq2", checkBoxImpinjFreq2.Checked);
            _clientUtil.SetConfigBoolValue("ImpinjFreq3", checkBoxImpinjFreq3.Checked);
            _clientUtil.SetConfigBoolValue("ImpinjFreq4", checkBoxImpinjFreq4.Checked);

            _clientUtil.SetConfigBoolValue("Alien", checkBoxAlien.Checked);
            _clientUtil.SetConfigValue("AlienIP", textBoxAlienIP.Text.Trim());
            _clientUtil.SetConfigValue("AlienPow", comboBoxAlienPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("DENSO", checkBoxDENSO.Checked);
            _clientUtil.SetConfigValue("DENSOPort", comboBox21.Text.Replace("COM", ""));            
            _clientUtil.SetConfigValue("DENSODisp1", comboBox31.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("DENSODisp2", comboBox30.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("DENSOWifi", checkBoxWifiDENSO.Checked);
            _clientUtil.SetConfigValue("DENSOWifiIP", textBoxDENSOWifiIP.Text.Trim());

            _clientUtil.SetConfigBoolValue("BALTECH", checkBoxBALTECH.Checked);
            _clientUtil.SetConfigValue("BALTECHPort", comboBox32.Text.Replace("COM", ""));
            _clientUtil.SetConfigBoolValue("BALTECH15693", checkBoxBALTECH1.Checked);
            _clientUtil.SetConfigBoolValue("BALTECH14443", checkBoxBALTECH2.Checked);

            _clientUtil.SetConfigBoolValue("MurataUHF", checkBoxMurataUHF.Checked);
            _clientUtil.SetConfigValue("MurataUHFPow", comboBoxMurataUHFPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("Blaster", checkBoxBlaster.Checked);
            _clientUtil.SetConfigValue("BlasterPort", comboBox34.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("BlasterPow", comboBoxBlasterPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("AT388", checkBoxAT388.Checked);
            _clientUtil.SetConfigValue("AT388Port", comboBox36.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("AT388Pow", comboBoxAT388Pow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("ATD100", checkBoxATD100.Checked);
            _clientUtil.SetConfigValue("ATD100Port", comboBox38.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("ATD100Pow", comboBoxATD100Pow.SelectedIndex.ToString());
            _clientUtil.SetConfigBoolValue("ATD100Buzzer", checkBoxATD100Buzzer.Checked);

            _clientUtil.SetConfigBoolValue("Stix", checkBoxStix.Checked);
            _clientUtil.SetConfigValue("StixPow", comboBoxStixPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("UR30", checkBoxDENSO2.Checked);
            _clientUtil.SetConfigValue("UR30Pow", comboBoxDENSO2Pow.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("UR30Port", comboBox35.Text.Replace("COM", ""));
            _clientUtil.SetConfigBoolValue("UR30Trigger", checkBoxDENSO2Trigger.Checked);

            _clientUtil.SetConfigBoolValue("MASPRO", checkBoxMASPRO.Checked);
            _clientUtil.SetConfigValue("MASPROPort", comboBox37.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("MASPROPow", comboBoxMASPROPOW.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("Android", checkBoxAndroid.Checked);
            _clientUtil.SetConfigValue("AndroidPort", comboBoxAndroidPort.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("AndroidDisp1", comboBoxAndroidDisp1.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("AndroidDisp2", comboBoxAndroidDisp2.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("AndroidWifi", checkBoxAndroidWifi.Checked);
            _clientUtil.SetConfigValue("AndroidWifiIP", textBoxAndroidWifiIP.Text.Trim());

            _clientUtil.SetConfigBoolValue("NR800", checkBoxNR800.Checked);
            _clientUtil.SetConfigValue("NR800Pow", comboBoxNR800Pow.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("NR800Port", comboBoxNR800Port.Text.Replace("COM", ""));

            _clientUtil.SetConfigBoolValue("ZebraPrinter", checkBoxZebraPrinter.Checked);
            // SelectedItem is null when nothing is selected, and calling ToString on it would
            // throw. The -1 branch writes an empty name instead.
            if (comboBoxZebraPrinter.SelectedIndex == -1)
            {
               _clientUtil.SetConfigValue("ZebraPrinterName", "");               
            }
            else
            {
                _clientUtil.SetConfigValue("ZebraPrinterName", comboBoxZebraPrinter.SelectedItem.ToString());
            }
            _clientUtil.SetConfigBoolValue("ZebraPrinterEncode", checkBoxZebraEncode.Checked);
            _clientUtil.SetConfigBoolValue("ZebraPrinterASCII", checkBoxZebraASCII.Checked);
            _clientUtil.SetConfigValue("ZebraPrinterWrite", comboBoxZebraEncode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("ZebraPrinterRead", comboBoxZebraReadEPC.SelectedIndex.ToString());
            // Multiline text is flattened to one line. CRLF pairs are replaced first and lone LF
            // characters second, each with the two characters backslash and n. Doing CRLF first
            // keeps a carriage return from being left behind, so "A\r\nB" is stored as A\nB with a
            // literal backslash.
            _clientUtil.SetConfigValue("ZebraZPL", textBoxZPL.Text.Trim().Replace("\r\n", "\\n").Replace("\n", "\\n"));

            _clientUtil.SetConfigBoolValue("D81RPrinter", checkBoxD81RPrinter.Checked);
            // Same null guard as the other printer-name combo above.
            if (comboBoxD81RPrinter.SelectedIndex == -1)
            {
                _clientUtil.SetConfigValue("D81RPrinterName", "");
            }
            else
            {
                _clientUtil.SetConfigValue("D81RPrinterName", comboBoxD81RPrinter.SelectedItem.ToString());
            }
            _clientUtil.SetConfigBoolValue("D81RPrinterEncode", checkBoxD81REncode.Checked);
            _clientUtil.SetConfigBoolValue("D81RPrinterASCII", checkBoxD81RASCII.Checked);
            _clientUtil.SetConfigValue("D81RPrinterWrite", comboBoxD81REncode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("D81RPrinterRead", comboBoxD81RReadEPC.SelectedIndex.ToString());
            // Same line-flattening as ZebraZPL.
            _clientUtil.SetConfigValue("D81RPrinterZPL", textBoxD81RZPL.Text.Trim().Replace("\r\n", "\\n").Replace("\n", "\\n"));
            
            _clientUtil.SetConfigBoolValue("TELRIVIAPrinter", checkBoxTELRIVIAPrinter.Checked);
            // Stored trimmed. It was parsed above whenever checkBoxTELRIVIAPrinter was checked or
            // this box held non-blank text.
            _clientUtil.SetConfigValue("SATOIP", textBoxSATOIPAddress.Text.Trim());
            _clientUtil.SetConfigBoolValue("TELRIVIAPrinterEncode", checkBoxTELRIVIAEncode.Checked);
            _clientUtil.SetConfigBoolValue("TELRIVIAPrinterASCII", checkBoxSATOASCII.Checked);
            _clientUtil.SetConfigValue("TELRIVIAPrinterWrite", comboBoxTELRIVIAEncode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("TELRIVIAPrinterReadArea", comboBoxTELRIVIARead.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("TELRIVIAPrinterRead", comboBoxTELRIVIAReadEPC.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("SATOEM4423", comboBoxSATONDEF.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("TELRIVIACryptoKey", comboBoxTELRIVIACryptoKey.SelectedIndex.ToString());
            // Same line-flattening as ZebraZPL.
            _clientUtil.SetConfigValue("SATOSBPL", textBoxSBPL.Text.Trim().Replace("\r\n", "\\n").Replace("\n", "\\n"));

            _clientUtil.SetConfigBoolValue("ATM2000", checkBoxATM2000.Checked);
            _clientUtil.SetConfigValue("ATM2000Port", comboBoxATM2000Port.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("ATM2000Pow", comboBoxATM2000Pow.SelectedIndex.ToString());
            _clientUtil.SetConfigBoolValue("A312", checkBoxa312.Checked);
            _clientUtil.SetConfigValue("A312IP", textBoxa312IP.Text.Trim());
            _clientUtil.SetConfigValue("A312Pow", comboBoxa312Pow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("BrotherPrinter", checkBoxBrotherPrinter.Checked);
            _clientUtil.SetConfigValue("BrotherIP", textBoxBrotherIPAddress.Text.Trim());
            _clientUtil.SetConfigBoolValue("BrotherPrinterEncode", checkBoxBrotherEncode.Checked);
            _clientUtil.SetConfigBoolValue("BrotherPrinterASCII", checkBoxBrotherASCII.Checked);
            _clientUtil.SetConfigValue("BrotherPrinterWrite", comboBoxBrotherEncode.SelectedIndex.ToString());
            _clientUtil.SetConfigValue("BrotherPrinterRead", comboBoxBrotherReadEPC.SelectedIndex.ToString());
            // Same line-flattening as ZebraZPL.
            _clientUtil.SetConfigValue("BrotherFBPL", textBoxFBPL.Text.Trim().Replace("\r\n", "\\n").Replace("\n", "\\n"));

            _clientUtil.SetConfigBoolValue("UTRSUN", checkBoxUTRSUN.Checked);
            _clientUtil.SetConfigValue("UTRSUNPort", comboBoxUTRSUNPort.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("UTRSUNPow", comboBoxUTRSUNPow.SelectedIndex.ToString());
            _clientUtil.SetConfigBoolValue("UTRSHR", checkBoxUTRSHR.Checked);
            _clientUtil.SetConfigValue("UTRSHRPort", comboBoxUTRSHRPort.Text.Replace("COM", ""));
            _clientUtil.SetConfigValue("UTRSHRPow", comboBoxUTRSHRPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("TR3", checkBoxTR3.Checked);
            _clientUtil.SetConfigValue("TR3Port", comboBoxTR3Port.Text.Replace("COM", ""));

            _clientUtil.SetConfigBoolValue("MR11", checkBoxMR11.Checked);
            _clientUtil.SetConfigValue("MR11Port", comboBoxMR11Port.Text.Replace("COM", ""));

            // The V780 keys take their values from the controls named OMRON, and the address was
            // parsed in the check block above.
            _clientUtil.SetConfigBoolValue("V780", checkBoxOMRON.Checked);
            _clientUtil.SetConfigValue("V780IP", textBoxOmronIP.Text.Trim());
            _clientUtil.SetConfigValue("V780Pow", comboBoxOmronPow.SelectedIndex.ToString());

            _clientUtil.SetConfigBoolValue("SoundOff", checkBoxSound.Checked);

            // TabSEQ serialization. Each entry is appended as ",key:value" in the order
            // _tabSeq.Keys yields them, and the leading comma is then dropped. For example, keys
            // a→1 and b→2 build ",a:1,b:2", which becomes "a:1,b:2". An empty collection leaves ""
            // and the Substring call is skipped.
            string si = "";
            foreach (var s in _tabSeq.Keys)
            {
                si = si + "," + s + ":" + _tabSeq[s].ToString();
            }
            if(si.Length>0) si = si.Substring(1);
            _clientUtil.SetConfigValue("TabSEQ", si);

            // SaveSetting runs once, after every Set call, and then the form is hidden. Unlike the
            // cancel path, ChangeConnectSetting is left as the change handlers set it.
            _clientUtil.SaveSetting();
            Hide();
        }

        /// <summary>
        /// Puts label5's current colour into the dialog's custom colour slot. CustomColors takes
        /// Win32 colour integers, hence ColorTranslator.ToWin32. On OK the label takes the picked
        /// colour, which the save handler later stores as FillColor; on cancel the label keeps its
        /// colour.
        /// </summary>
        private void button3_Click(object sender, EventArgs e)
        {
            ColorDialog cd = new ColorDialog();            
            cd.CustomColors = new int[] { ColorTranslator.ToWin32(label5.BackColor) };
            if (cd.ShowDialog() == DialogResult.OK)
            {
                label5.BackColor = cd.Color;
            }
        }

        /// <summary>
        /// button3, the colour picker, can be used only while checkBoxChangeBC is checked. The save
        /// handler stores label5's colour whatever the state of the checkbox.
        /// </summary>
        private void checkBoxChangeBC_CheckedChanged(object sender, EventArgs e)
        {
            button3.Enabled = checkBoxChangeBC.Checked;
        }

        /// <summary>
        /// Both radio buttons follow checkBoxTime, but only radioButtonTime1's state is saved,
        /// under InputTimeReplace.
        /// </summary>
        private void checkBoxTime_CheckedChanged(object sender, EventArgs e)
        {
            radioButtonTime1.Enabled = checkBoxTime.Checked;
            radioButtonTime2.Enabled = checkBoxTime.Checked;
        }

        /// <summary>
        /// The macro combo is enabled only while its checkbox is checked. Its text is still saved
        /// whether or not it is enabled.
        /// </summary>
        private void checkBoxMacro1_CheckedChanged(object sender, EventArgs e)
        {
            comboBoxMacro1.Enabled = checkBoxMacro1.Checked;
        }

        private void checkBoxMacro2_CheckedChanged(object sender, EventArgs e)
        {
            comboBoxMacro2.Enabled = checkBoxMacro2.Checked;
        }

        private void checkBoxMacro3_CheckedChanged(object sender, EventArgs e)
        {
            comboBoxMacro3.Enabled = checkBoxMacro3.Checked;
        }

        /// <summary>
        /// Passes a fixed web address to Process.Start, which hands the string to the shell's
        /// default handler for it.
        /// </summary>
        private void pictureBox3_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("http://vendor.example/?page_id=10");
        }

        /// <summary>
        /// Opens the same address as pictureBox3.
        /// </summary>
        private void pictureBox4_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("http://vendor.example/?page_id=10");
        }

        /// <summary>
        /// Copies _afterSetting into ChangeConnectSetting instead of setting it to true, so an edit
        /// marks the connection settings as changed only while _afterSetting is true. It also
        /// enables the key box only while hashing is checked.
        /// </summary>
        private void checkBoxHash_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
            textBoxHash.Enabled = checkBoxHash.Checked;
        }

        /// <summary>
        /// Same flag copy as the other change handlers; nothing else happens.
        /// </summary>
        private void checkBoxDorlatix_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// A selection change counts as a connection-setting change, subject to _afterSetting.
        /// </summary>
        private void comboBox1_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Value changes on the numeric controls raise the same flag.
        /// </summary>
        private void numericUpDown1_ValueChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void numericUpDown2_ValueChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBox3_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxPana_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox2_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxFeliCa_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Runs on every keystroke, so each character typed into the key box copies _afterSetting
        /// again.
        /// </summary>
        private void textBoxHash_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Other close reasons, such as the application exiting or Windows shutting down, pass
        /// through untouched, so the form does not block them.
        /// </summary>
        private void SettingForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // A close by the user is cancelled and the form is hidden instead. The same instance and
            // its control values survive for the next time it is shown.
            if (e.CloseReason != CloseReason.UserClosing) return;
            e.Cancel = true;
            Hide();
        }

        /// <summary>
        /// The row's name box and macro combo both follow the checkbox. The save handler asks for a
        /// name only while this box is checked.
        /// </summary>
        private void checkBoxButton1_CheckedChanged(object sender, EventArgs e)
        {
            textBoxButton1.Enabled = checkBoxButton1.Checked;
            comboBoxButton1.Enabled = checkBoxButton1.Checked;
        }

        private void checkBoxButton2_CheckedChanged(object sender, EventArgs e)
        {
            textBoxButton2.Enabled = checkBoxButton2.Checked;
            comboBoxButton2.Enabled = checkBoxButton2.Checked;
        }

        private void checkBoxButton3_CheckedChanged(object sender, EventArgs e)
        {
            textBoxButton3.Enabled = checkBoxButton3.Checked;
            comboBoxButton3.Enabled = checkBoxButton3.Checked;
        }

        private void checkBoxButton4_CheckedChanged(object sender, EventArgs e)
        {
            textBoxButton4.Enabled = checkBoxButton4.Checked;
            comboBoxButton4.Enabled = checkBoxButton4.Checked;
        }

        /// <summary>
        /// The fifth command row follows the same rule as the others.
        /// </summary>
        private void checkBoxButton5_CheckedChanged(object sender, EventArgs e)
        {
            textBoxButton5.Enabled = checkBoxButton5.Checked;
            comboBoxButton5.Enabled = checkBoxButton5.Checked;
        }

        /// <summary>
        /// Same enable rule as the other macro checkboxes.
        /// </summary>
        private void checkBoxMacro4_CheckedChanged(object sender, EventArgs e)
        {
            comboBoxMacro4.Enabled = checkBoxMacro4.Checked;
        }

        private void checkBoxMacro5_CheckedChanged(object sender, EventArgs e)
        {
            comboBoxMacro5.Enabled = checkBoxMacro5.Checked;
        }

        /// <summary>
        /// Only copies _afterSetting into ChangeConnectSetting.
        /// </summary>
        private void checkBoxBrother_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxAT870_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// A port selection change is treated as a connection-setting change.
        /// </summary>
        private void comboBox4_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxDHT126S_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox8_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxKDC200_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox10_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxACS_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Mirrors checkBoxHash: it raises the flag and enables textBoxHashACS only while the box
        /// is checked.
        /// </summary>
        private void checkBoxHashACS_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
            textBoxHashACS.Enabled = checkBoxHashACS.Checked;
        }

        private void textBoxHashACS_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxImpinj_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Runs on each edit to the address text, before any parse check; parsing happens only in
        /// the save handler.
        /// </summary>
        private void textBoxImpinjIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// A power-level change is treated as a connection-setting change, subject to
        /// _afterSetting.
        /// </summary>
        private void comboBoxImpinjPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxASI4300_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox13_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxMRFID_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox14_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxMagellan_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Each text edit raises the flag, as the other address boxes do.
        /// </summary>
        private void textBoxMagellanIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxCIDS_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void textBoxCIDSIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
      
        /// <summary>
        /// Same flag copy as the rest of the change handlers.
        /// </summary>
        private void checkBoxDAG_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
    }
}
