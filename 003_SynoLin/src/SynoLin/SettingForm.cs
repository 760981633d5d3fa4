/*
 * Loads every setting from the shared _clientUtil store into the controls of a many-tab settings
 * dialog, passing the matching application setting as the second argument of each read. Before any
 * control is filled, the constructor copies each reader flag into the Prev properties, so the
 * values from the moment the form opened stay available after the user edits the check boxes. Tab
 * pages are first reordered from a stored list of "caption:rank" pairs. priorityUp then keeps
 * _tabSeq and the visible page order in step by giving one caption rank 0 and pushing every other
 * rank back by one. _afterSetting flips to true only as the constructor's last step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Reflection;
using System.Windows.Forms;

namespace SynoLin
{
    public partial class SettingForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Maps a tab page caption to its rank, where a lower rank means nearer the front. It is
        /// filled from the "TabSEQ" store value as comma-separated caption:rank pairs, so
        /// "Impinj:1,Alien:0" gives the order Alien, then Impinj, then every page the string does
        /// not name. Ranks need not be consecutive; only their relative order matters when the
        /// constructor sorts them.
        /// </summary>
        private Dictionary<string, int> _tabSeq = new Dictionary<string, int>();

        /// <summary>
        /// The settings store shared with the workbook; OK writes every value through it.
        /// </summary>
        private ZENNOLIOClientUtil _clientUtil;

        /// <summary>
        /// True once the constructor has filled every control, so the change handlers count only
        /// changes made by the user.
        /// </summary>
        private bool _afterSetting;

        /// <summary>
        /// Set when a reader, its port or its power was changed; the workbook then reconnects.
        /// </summary>
        public bool ChangeConnectSetting { get; private set; }

        // Reader flags as stored when the form opened; the workbook stops the readers that were on.
        public bool PrevUseFeliCa { get; private set; }
        public bool PrevUseAT870 { get; private set; }
        public bool PrevUseKDC200 { get; private set; }
        public bool PrevUseMRFID { get; private set; }
        public bool PrevUseACS { get; private set; }
        public bool PrevUseASI4300 { get; private set; }
        public bool PrevUseImpinj { get; private set; }
        public bool PrevUseAlien { get; private set; }
        public bool PrevUseDENSO { get; private set; }
        public bool PrevUseMorphic { get; private set; }
        public bool PrevUseTOKIN { get; private set; }
        public bool PrevUseBALTECH { get; private set; }
        public bool PrevUseMurataUHF { get; private set; }
        public bool PrevUseBlaster { get; private set; }
        public bool PrevUseAT388 { get; private set; }
        public bool PrevUseATD100 { get; private set; }
        public bool PrevUseStix { get; private set; }
        public bool PrevUseUR30 { get; private set; }
        public bool PrevMASPRO { get; private set; }
        public bool PrevUseAndroid { get; private set; }
        public bool PrevUseNR800 { get; private set; }
        public bool PrevUseATM2000 { get; private set; }
        public bool PrevUseA312 { get; private set; }
        public bool PrevUseUTRSUN { get; private set; }
        public bool PrevUseUTRSHR { get; private set; }
        public bool PrevUseTR3 { get; private set; }
        public bool PrevUseMR11 { get; private set; }
        public bool PrevUseV780 { get; private set; }

        /// <summary>
        /// Moves the tab page whose caption is key to the front. A key with no page is ignored.
        /// </summary>
        private void moveTop(string key)
        {
            // Returns as soon as the page has been removed and re-inserted, so the foreach never
            // advances its enumerator over a TabPages collection it has just changed. Only the
            // first page whose caption matches is moved.
            foreach (TabPage tp in tabControl1.TabPages)
            {
                // The match is an exact, case-sensitive string comparison on the visible caption,
                // so a key must equal the page's Text character for character.
                if (tp.Text == key)
                {
                    tabControl1.TabPages.Remove(tp);
                    // Removing the page and then inserting it at index 0 leaves the other pages in
                    // their previous relative order, each shifted one place back.
                    tabControl1.TabPages.Insert(0, tp);
                    return;
                }
            }
        }

        /// <summary>
        /// Gives key the first place in the saved tab order, pushes the others back by one and
        /// moves its page to the front.
        /// </summary>
        private void priorityUp(string key)
        {
            // The keys are copied into a list first, so the loop enumerates a snapshot while it
            // writes new values into the dictionary.
            foreach (string k in _tabSeq.Keys.ToList())
            {
                // Every existing rank grows by one, which keeps the old order among the other
                // pages. For example, {A:0, B:1} with key B becomes {A:1, B:2} here, and then
                // {A:1, B:0} after the next line, so B sorts ahead of A.
                _tabSeq[k]++;
            }
            // The indexer also adds key with rank 0 when it is not yet present, so a page that has
            // never been promoted still gets a place in the saved order.
            _tabSeq[key] = 0;
            moveTop(key);
            // After moveTop the promoted page sits at index 0, so selecting index 0 shows that
            // page.
            tabControl1.SelectedIndex = 0;
        }

        /// <summary>
        /// macro supplies the macro names offered in every macro and command combo box. version is
        /// compared with "11.0" to choose which hint lines go into the tooltips. clientUtil is the
        /// store that every value here is read from.
        /// </summary>
        public SettingForm(List<string> macro, string version, ZENNOLIOClientUtil clientUtil)
        {
            // Reading Handle forces the native tab control to be created before moveTop reorders
            // the pages with Remove and Insert, so the new order is applied to the control itself
            // and not only to its page list.
            InitializeComponent();
            _ = tabControl1.Handle;

            // Both flags start false. _afterSetting stays false through all the control
            // assignments below and is set to true only at the end of the constructor.
            this.ChangeConnectSetting = false;
            this._afterSetting = false;

            this._clientUtil = clientUtil;

            // With the default "" the split yields a single empty string, which has no colon and
            // is skipped, so an unset store leaves _tabSeq empty and the designer's page order
            // unchanged.
            foreach (string seq in _clientUtil.GetStrValue("TabSEQ", "").Split(','))
            {
                // Only entries that split into exactly two parts are used. An entry with no colon,
                // or with more than one colon, is ignored.
                string[] tmp = seq.Split(':');
                if (tmp.Length == 2)
                {
                    // int.Parse throws on a rank that is not an integer. Add throws when the same
                    // caption appears twice in the string.
                    _tabSeq.Add(tmp[0], int.Parse(tmp[1]));
                }
            }
            if (_tabSeq.Count > 0)
            {
                // The pages are moved to the front in descending rank, so the page with the
                // smallest rank is moved last and ends up first. With {A:2, B:0, C:1} the moves
                // are A, then C, then B, which leaves the order B, C, A, followed by the pages the
                // list does not name.
                foreach (KeyValuePair<string, int> kvp in _tabSeq.OrderByDescending(x => x.Value))
                {
                    moveTop(kvp.Key);
                }
            }
            // The reordering leaves the selection wherever it was, so the front page is selected
            // explicitly.
            tabControl1.SelectedIndex = 0;

            // ピクチャーボックスにイベントを追加
            foreach (TabPage tp in tabControl1.TabPages)
            {
                // Only the direct children of each page are examined. A picture box placed inside
                // a panel or group box on a page does not get the pictureBox_Click handler.
                foreach (Control cont in tp.Controls)
                {
                    if (cont is PictureBox)
                    {
                        ((PictureBox)cont).Click += new EventHandler(pictureBox_Click);
                    }
                }
            }

            // These snapshots are taken before any check box is set, and each reads the same store
            // key that the matching check box reads further down. That keeps the flags as they
            // were when the dialog opened, even after the user has changed the check boxes.
            this.PrevUseFeliCa = _clientUtil.GetBoolValue("FeliCa", SynoLin.Properties.Settings.Default.FeliCa);
            this.PrevUseAT870 = _clientUtil.GetBoolValue("AT870", SynoLin.Properties.Settings.Default.AT870);
            this.PrevUseKDC200 = _clientUtil.GetBoolValue("KDC200", SynoLin.Properties.Settings.Default.KDC200);
            this.PrevUseMRFID = _clientUtil.GetBoolValue("MRFID", SynoLin.Properties.Settings.Default.MRFID);
            this.PrevUseACS = _clientUtil.GetBoolValue("ACS", SynoLin.Properties.Settings.Default.ACS);
            this.PrevUseASI4300 = _clientUtil.GetBoolValue("ASI4300", SynoLin.Properties.Settings.Default.ASI4300);
            this.PrevUseImpinj = _clientUtil.GetBoolValue("Impinj", SynoLin.Properties.Settings.Default.Impinj);
            this.PrevUseAlien = _clientUtil.GetBoolValue("Alien", SynoLin.Properties.Settings.Default.Alien);
            this.PrevUseDENSO = _clientUtil.GetBoolValue("DENSO", SynoLin.Properties.Settings.Default.DENSO);
            this.PrevUseMorphic = _clientUtil.GetBoolValue("Morphic", SynoLin.Properties.Settings.Default.Morphic);
            this.PrevUseTOKIN = _clientUtil.GetBoolValue("TOKIN", SynoLin.Properties.Settings.Default.TOKIN);
            this.PrevUseBALTECH = _clientUtil.GetBoolValue("BALTECH", SynoLin.Properties.Settings.Default.BALTECH);
            this.PrevUseMurataUHF = _clientUtil.GetBoolValue("MurataUHF", SynoLin.Properties.Settings.Default.MurataUHF);
            this.PrevUseBlaster = _clientUtil.GetBoolValue("Blaster", SynoLin.Properties.Settings.Default.Blaster);
            this.PrevUseAT388 = _clientUtil.GetBoolValue("AT388", SynoLin.Properties.Settings.Default.AT388);
            this.PrevUseATD100 = _clientUtil.GetBoolValue("ATD100", SynoLin.Properties.Settings.Default.ATD100);
            this.PrevUseStix = _clientUtil.GetBoolValue("Stix", SynoLin.Properties.Settings.Default.Stix);
            this.PrevUseUR30 = _clientUtil.GetBoolValue("UR30", SynoLin.Properties.Settings.Default.UR30);
            this.PrevMASPRO = _clientUtil.GetBoolValue("MASPRO", SynoLin.Properties.Settings.Default.MASPRO);
            this.PrevUseAndroid = _clientUtil.GetBoolValue("Android", SynoLin.Properties.Settings.Default.Android);
            this.PrevUseNR800 = _clientUtil.GetBoolValue("NR800", SynoLin.Properties.Settings.Default.NR800);
            this.PrevUseATM2000 = _clientUtil.GetBoolValue("ATM2000", SynoLin.Properties.Settings.Default.ATM2000);
            this.PrevUseA312 = _clientUtil.GetBoolValue("A312", SynoLin.Properties.Settings.Default.A312);
            this.PrevUseUTRSUN = _clientUtil.GetBoolValue("UTRSUN", SynoLin.Properties.Settings.Default.UTRSUN);
            this.PrevUseUTRSHR = _clientUtil.GetBoolValue("UTRSHR", SynoLin.Properties.Settings.Default.UTRSHR);
            this.PrevUseTR3 = _clientUtil.GetBoolValue("TR3", SynoLin.Properties.Settings.Default.TR3);
            this.PrevUseMR11 = _clientUtil.GetBoolValue("MR11", SynoLin.Properties.Settings.Default.MR11);
            this.PrevUseV780 = _clientUtil.GetBoolValue("V780", SynoLin.Properties.Settings.Default.V780);
            Version est = Assembly.GetExecutingAssembly().GetName().Version;
            this.Text = SynoLin.Properties.Resources.SettingTitle1 + est.Major.ToString() + "." + est.Minor.ToString() + "." + est.Build.ToString() + " " + SynoLin.Properties.Resources.SettingTitle2;

            // macroText stays empty when the workbook has at least one macro. Otherwise it holds
            // hint lines that are appended to every macro and command tooltip.
            string macroText = "";
            if (macro.Count == 0)
            {
                macroText += "\n";
                macroText += SynoLin.Properties.Resources.Macro1 + "\n";
                macroText += "\n";
                // The comparison is an exact string match, so only the string "11.0" chooses the
                // Macro2/Macro3 lines. Every other version string, including "11", gets the
                // three-line Macro4 to Macro6 text.
                if (version.Equals("11.0"))
                {
                    macroText += SynoLin.Properties.Resources.Macro2 + "\n";
                    macroText += SynoLin.Properties.Resources.Macro3;
                }
                else
                {
                    macroText += SynoLin.Properties.Resources.Macro4 + "\n";
                    macroText += SynoLin.Properties.Resources.Macro5 + "\n";
                    macroText += SynoLin.Properties.Resources.Macro6;
                }
            }
            // The Macro7 resource stores line breaks as the two characters backslash and n, and
            // Replace turns them into real newlines for the tooltip. Macro8 below gets no such
            // replacement and is joined to macroText with a plain "\n".
            toolTip1.SetToolTip(comboBoxMacro1, SynoLin.Properties.Resources.Macro7.Replace("\\n", "\n") + macroText);
            toolTip1.SetToolTip(comboBoxMacro2, SynoLin.Properties.Resources.Macro7.Replace("\\n", "\n") + macroText);
            toolTip1.SetToolTip(comboBoxMacro3, SynoLin.Properties.Resources.Macro7.Replace("\\n", "\n") + macroText);
            toolTip1.SetToolTip(comboBoxMacro4, SynoLin.Properties.Resources.Macro7.Replace("\\n", "\n") + macroText);
            toolTip1.SetToolTip(comboBoxMacro5, SynoLin.Properties.Resources.Macro7.Replace("\\n", "\n") + macroText);
            toolTip1.SetToolTip(comboBoxButton1, SynoLin.Properties.Resources.Macro8 + "\n" + macroText);
            toolTip1.SetToolTip(comboBoxButton2, SynoLin.Properties.Resources.Macro8 + "\n" + macroText);
            toolTip1.SetToolTip(comboBoxButton3, SynoLin.Properties.Resources.Macro8 + "\n" + macroText);
            toolTip1.SetToolTip(comboBoxButton4, SynoLin.Properties.Resources.Macro8 + "\n" + macroText);
            toolTip1.SetToolTip(comboBoxButton5, SynoLin.Properties.Resources.Macro8 + "\n" + macroText);

            // The Wi-Fi tooltip pair is shared by the AT870, Morphic, DENSO and Android tabs. Each
            // resource gets the same backslash-n to newline conversion.
            toolTip1.SetToolTip(checkBoxAT870Wifi, SynoLin.Properties.Resources.TooltipWifi.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxAT870WifiIP, SynoLin.Properties.Resources.TooltipWifiIP.Replace("\\n", "\n"));
            toolTip1.SetToolTip(checkBoxWifiMorphic, SynoLin.Properties.Resources.TooltipWifi.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxMorphicWifiIP, SynoLin.Properties.Resources.TooltipWifiIP.Replace("\\n", "\n"));
            toolTip1.SetToolTip(checkBoxWifiDENSO, SynoLin.Properties.Resources.TooltipWifi.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxDENSOWifiIP, SynoLin.Properties.Resources.TooltipWifiIP.Replace("\\n", "\n"));
            toolTip1.SetToolTip(checkBoxAndroidWifi, SynoLin.Properties.Resources.TooltipWifi.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxAndroidWifiIP, SynoLin.Properties.Resources.TooltipWifiIP.Replace("\\n", "\n"));

            // The ZPL template boxes on two tabs share the TooltipZD500R text, while the SBPL box
            // uses TooltipCT4LX.
            toolTip1.SetToolTip(textBoxZPL, SynoLin.Properties.Resources.TooltipZD500R.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxSBPL, SynoLin.Properties.Resources.TooltipCT4LX.Replace("\\n", "\n"));
            toolTip1.SetToolTip(textBoxD81RZPL, SynoLin.Properties.Resources.TooltipZD500R.Replace("\\n", "\n"));

            // All port combo boxes are emptied before they are filled, so each port list comes
            // only from the serial ports found below.
            comboBox4.Items.Clear();
            comboBox10.Items.Clear();
            comboBox13.Items.Clear();
            comboBox14.Items.Clear();
            comboBox21.Items.Clear();
            comboBox25.Items.Clear();
            comboBox32.Items.Clear();
            comboBox34.Items.Clear();
            comboBox35.Items.Clear();
            comboBox36.Items.Clear();
            comboBox37.Items.Clear();
            comboBox38.Items.Clear();
            comboBoxAndroidPort.Items.Clear();
            comboBoxNR800Port.Items.Clear();
            comboBoxATM2000Port.Items.Clear();
			comboBoxUTRSUNPort.Items.Clear();
			comboBoxUTRSHRPort.Items.Clear();
			comboBoxTR3Port.Items.Clear();
            comboBoxMR11Port.Items.Clear();
            // GetPortNames can return names with extra trailing characters. Each name is cleaned
            // up and then added, in the same form, to every port combo box.
            foreach (string portName in System.IO.Ports.SerialPort.GetPortNames())
            {
                string tmp = portName;
                // A name is cut by one character when the part after "COM" is not an integer, or
                // when the name is longer than five characters. For example, "COM3x" has the
                // non-numeric tail "3x", so it is cut to "COM3".
                if (tmp.Length > 1 && (!int.TryParse(tmp.Replace("COM", ""), out int num) || tmp.Length > 5))
                {
                    tmp = tmp.Substring(0, tmp.Length - 1);
                }
                // A name that still does not parse as "COM" plus an integer after the cut is left
                // out of every list. num1 is the port number compared with each stored port
                // setting.
                if (int.TryParse(tmp.Replace("COM", ""), out int num1))
                {
                    // comboBox4, 10, 13, 14, 21, 25, 32, 34, 36, 38, 35 and 37 hold the AT870,
                    // KDC200, ASI4300, MRFID, DENSO, Morphic, BALTECH, Blaster, AT388, ATD100,
                    // UR30 and MASPRO ports, as the checks below show.
                    comboBox4.Items.Add(tmp);
                    comboBox10.Items.Add(tmp);
                    comboBox13.Items.Add(tmp);
                    comboBox14.Items.Add(tmp);
                    comboBox21.Items.Add(tmp);
                    comboBox25.Items.Add(tmp);
                    comboBox32.Items.Add(tmp);
                    comboBox34.Items.Add(tmp);
                    comboBox36.Items.Add(tmp);
                    comboBox38.Items.Add(tmp);
                    comboBox35.Items.Add(tmp);
                    comboBox37.Items.Add(tmp);
                    comboBoxAndroidPort.Items.Add(tmp);
                    comboBoxNR800Port.Items.Add(tmp);
                    comboBoxATM2000Port.Items.Add(tmp);
                    comboBoxUTRSUNPort.Items.Add(tmp);
                    comboBoxUTRSHRPort.Items.Add(tmp);
                    comboBoxTR3Port.Items.Add(tmp);
                    comboBoxMR11Port.Items.Add(tmp);
                    // Each reader's stored port number is read again for every port name. The
                    // entry just added is selected only when its number equals that setting. If no
                    // listed port matches, the combo box has no selection, because its items were
                    // cleared above. If two names clean up to the same port, both are added and
                    // the later one ends up selected.
                    if (num1 == _clientUtil.GetIntValue("AT870Port", SynoLin.Properties.Settings.Default.AT870Port))
                    {
                        comboBox4.SelectedIndex = comboBox4.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("KDC200Port", SynoLin.Properties.Settings.Default.KDC200Port))
                    {
                        comboBox10.SelectedIndex = comboBox10.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("ASI4300Port", SynoLin.Properties.Settings.Default.ASI4300Port))
                    {
                        comboBox13.SelectedIndex = comboBox13.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("MRFIDPort", SynoLin.Properties.Settings.Default.MRFIDPort))
                    {
                        comboBox14.SelectedIndex = comboBox14.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("DENSOPort", SynoLin.Properties.Settings.Default.DENSOPort))
                    {
                        comboBox21.SelectedIndex = comboBox21.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("MorphicPort", SynoLin.Properties.Settings.Default.MorphicPort))
                    {
                        comboBox25.SelectedIndex = comboBox25.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("BALTECHPort", SynoLin.Properties.Settings.Default.BALTECHPort))
                    {
                        comboBox32.SelectedIndex = comboBox32.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("BlasterPort", SynoLin.Properties.Settings.Default.BlasterPort))
                    {
                        comboBox34.SelectedIndex = comboBox34.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("AT388Port", SynoLin.Properties.Settings.Default.AT388Port))
                    {
                        comboBox36.SelectedIndex = comboBox36.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("ATD100Port", SynoLin.Properties.Settings.Default.ATD100Port))
                    {
                        comboBox38.SelectedIndex = comboBox38.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("UR30Port", SynoLin.Properties.Settings.Default.UR30Port))
                    {
                        comboBox35.SelectedIndex = comboBox35.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("MASPROPort", SynoLin.Properties.Settings.Default.MASPROPort))
                    {
                        comboBox37.SelectedIndex = comboBox37.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("AndroidPort", SynoLin.Properties.Settings.Default.AndroidPort))
                    {
                        comboBoxAndroidPort.SelectedIndex = comboBoxAndroidPort.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("NR800Port", SynoLin.Properties.Settings.Default.NR800Port))
                    {
                        comboBoxNR800Port.SelectedIndex = comboBoxNR800Port.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("ATM2000Port", SynoLin.Properties.Settings.Default.ATM2000Port))
                    {
                        comboBoxATM2000Port.SelectedIndex = comboBoxATM2000Port.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("UTRSUNPort", SynoLin.Properties.Settings.Default.UTRSUNPort))
                    {
                        comboBoxUTRSUNPort.SelectedIndex = comboBoxUTRSUNPort.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("UTRSHRPort", SynoLin.Properties.Settings.Default.UTRSHRPort))
                    {
                        comboBoxUTRSHRPort.SelectedIndex = comboBoxUTRSHRPort.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("TR3Port", SynoLin.Properties.Settings.Default.TR3Port))
                    {
                        comboBoxTR3Port.SelectedIndex = comboBoxTR3Port.Items.Count - 1;
                    }
                    if (num1 == _clientUtil.GetIntValue("MR11Port", SynoLin.Properties.Settings.Default.MR11Port))
                    {
                        comboBoxMR11Port.SelectedIndex = comboBoxMR11Port.Items.Count - 1;
                    }
                }
            }

            //Tab1
            checkBox1.Checked = !_clientUtil.GetBoolValue("Replace", SynoLin.Properties.Settings.Default.Replace);
            // From here, the Tab1 controls are set straight from their store keys. Each macro
            // check box is read before its combo box is filled, because the combo box's Enabled
            // state is copied from the check box.
            checkBox2.Checked = _clientUtil.GetBoolValue("Duplicate", SynoLin.Properties.Settings.Default.Duplicate);
            checkBoxDupIgnore.Checked = _clientUtil.GetBoolValue("DuplicateIgnore", SynoLin.Properties.Settings.Default.DuplicateIgnore);
            checkBoxWidth.Checked = _clientUtil.GetBoolValue("AutoCellWidth", SynoLin.Properties.Settings.Default.AutoCellWidth);
            checkBoxMacro1.Checked = _clientUtil.GetBoolValue("ExecMacro1", SynoLin.Properties.Settings.Default.ExecMacro1);
            comboBoxMacro1.Items.Clear();
            // Every combo box gets the full macro list. Text is set only when the stored macro
            // name equals one of the list entries exactly, so a stored name that is not in the
            // workbook leaves the combo box text as it was.
            foreach (string macroName in macro)
            {
                comboBoxMacro1.Items.Add(macroName);
                if (_clientUtil.GetStrValue("ExecMacro1Name", SynoLin.Properties.Settings.Default.ExecMacro1Name).Equals(macroName))
                {
                    comboBoxMacro1.Text = macroName;
                }
            }
            // The combo box can be changed only while its execute check box is checked. Each macro
            // pair below follows the same rule.
            comboBoxMacro1.Enabled = checkBoxMacro1.Checked;
            checkBox4.Checked = _clientUtil.GetBoolValue("FindMsgBox", SynoLin.Properties.Settings.Default.FindMsgBox);
            checkBoxMacro2.Checked = _clientUtil.GetBoolValue("ExecMacro2", SynoLin.Properties.Settings.Default.ExecMacro2);
            comboBoxMacro2.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxMacro2.Items.Add(macroName);
                if (_clientUtil.GetStrValue("ExecMacro2Name", SynoLin.Properties.Settings.Default.ExecMacro2Name).Equals(macroName))
                {
                    comboBoxMacro2.Text = macroName;
                }
            }
            comboBoxMacro2.Enabled = checkBoxMacro2.Checked;
            checkBoxMacro4.Checked = _clientUtil.GetBoolValue("ExecMacro4", SynoLin.Properties.Settings.Default.ExecMacro4);
            comboBoxMacro4.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxMacro4.Items.Add(macroName);
                if (_clientUtil.GetStrValue("ExecMacro4Name", SynoLin.Properties.Settings.Default.ExecMacro4Name).Equals(macroName))
                {
                    comboBoxMacro4.Text = macroName;
                }
            }
            comboBoxMacro4.Enabled = checkBoxMacro4.Checked;
            checkBoxChangeBC.Checked = _clientUtil.GetBoolValue("ChangeBackColor", SynoLin.Properties.Settings.Default.ChangeBackColor);
            // The colour button is enabled together with ChangeBackColor. label5 shows the stored
            // FillColor as its background colour.
            button3.Enabled = checkBoxChangeBC.Checked;
            label5.BackColor = _clientUtil.GetColorValue("FillColor", SynoLin.Properties.Settings.Default.FillColor);
            checkBoxTime.Checked = _clientUtil.GetBoolValue("InputTime", SynoLin.Properties.Settings.Default.InputTime);
            // Only the first radio button is set from InputTimeReplace. Both radio buttons are
            // enabled only when InputTime is checked.
            radioButtonTime1.Checked = _clientUtil.GetBoolValue("InputTimeReplace", SynoLin.Properties.Settings.Default.InputTimeReplace);
            radioButtonTime1.Enabled = checkBoxTime.Checked;
            radioButtonTime2.Enabled = checkBoxTime.Checked;
            checkBoxMacro3.Checked = _clientUtil.GetBoolValue("ExecMacro3", SynoLin.Properties.Settings.Default.ExecMacro3);
            comboBoxMacro3.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxMacro3.Items.Add(macroName);
                if (_clientUtil.GetStrValue("ExecMacro3Name", SynoLin.Properties.Settings.Default.ExecMacro3Name).Equals(macroName))
                {
                    comboBoxMacro3.Text = macroName;
                }
            }
            comboBoxMacro3.Enabled = checkBoxMacro3.Checked;
            checkBoxMacro5.Checked = _clientUtil.GetBoolValue("ExecMacro5", SynoLin.Properties.Settings.Default.ExecMacro5);
            comboBoxMacro5.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxMacro5.Items.Add(macroName);
                if (_clientUtil.GetStrValue("ExecMacro5Name", SynoLin.Properties.Settings.Default.ExecMacro5Name).Equals(macroName))
                {
                    comboBoxMacro5.Text = macroName;
                }
            }
            comboBoxMacro5.Enabled = checkBoxMacro5.Checked;
            // StartSelect is stored one-based, from 1 to 3, and the combo box is zero-based, so a
            // stored 3 selects index 2. Any value outside 1 to 3 selects the first entry.
            if (_clientUtil.GetIntValue("StartSelect", SynoLin.Properties.Settings.Default.StartSelect) >= 1 && _clientUtil.GetIntValue("StartSelect", SynoLin.Properties.Settings.Default.StartSelect) <= 3)
            {
                comboBoxStartUp.SelectedIndex = _clientUtil.GetIntValue("StartSelect", SynoLin.Properties.Settings.Default.StartSelect) - 1;
            }
            else
            {
                comboBoxStartUp.SelectedIndex = 0;
            }

            //Tab2
            checkBoxButton1.Checked = _clientUtil.GetBoolValue("Command1", SynoLin.Properties.Settings.Default.Command1);
            // Each custom command uses three keys: an on/off flag, a button caption and the macro
            // it runs. The caption box and the macro box are enabled only while the flag is
            // checked.
            textBoxButton1.Text = _clientUtil.GetStrValue("Command1Name", SynoLin.Properties.Settings.Default.Command1Name);
            comboBoxButton1.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxButton1.Items.Add(macroName);
                if (_clientUtil.GetStrValue("Command1Macro", SynoLin.Properties.Settings.Default.Command1Macro).Equals(macroName))
                {
                    comboBoxButton1.Text = macroName;
                }
            }
            textBoxButton1.Enabled = checkBoxButton1.Checked;
            comboBoxButton1.Enabled = checkBoxButton1.Checked;

            checkBoxButton2.Checked = _clientUtil.GetBoolValue("Command2", SynoLin.Properties.Settings.Default.Command2);
            textBoxButton2.Text = _clientUtil.GetStrValue("Command2Name", SynoLin.Properties.Settings.Default.Command2Name);
            comboBoxButton2.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxButton2.Items.Add(macroName);
                if (_clientUtil.GetStrValue("Command2Macro", SynoLin.Properties.Settings.Default.Command2Macro).Equals(macroName))
                {
                    comboBoxButton2.Text = macroName;
                }
            }
            textBoxButton2.Enabled = checkBoxButton2.Checked;
            comboBoxButton2.Enabled = checkBoxButton2.Checked;

            checkBoxButton3.Checked = _clientUtil.GetBoolValue("Command3", SynoLin.Properties.Settings.Default.Command3);
            textBoxButton3.Text = _clientUtil.GetStrValue("Command3Name", SynoLin.Properties.Settings.Default.Command3Name);
            comboBoxButton3.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxButton3.Items.Add(macroName);
                if (_clientUtil.GetStrValue("Command3Macro", SynoLin.Properties.Settings.Default.Command3Macro).Equals(macroName))
                {
                    comboBoxButton3.Text = macroName;
                }
            }
            textBoxButton3.Enabled = checkBoxButton3.Checked;
            comboBoxButton3.Enabled = checkBoxButton3.Checked;

            checkBoxButton4.Checked = _clientUtil.GetBoolValue("Command4", SynoLin.Properties.Settings.Default.Command4);
            textBoxButton4.Text = _clientUtil.GetStrValue("Command4Name", SynoLin.Properties.Settings.Default.Command4Name);
            comboBoxButton4.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxButton4.Items.Add(macroName);
                if (_clientUtil.GetStrValue("Command4Macro", SynoLin.Properties.Settings.Default.Command4Macro).Equals(macroName))
                {
                    comboBoxButton4.Text = macroName;
                }
            }
            textBoxButton4.Enabled = checkBoxButton4.Checked;
            comboBoxButton4.Enabled = checkBoxButton4.Checked;

            checkBoxButton5.Checked = _clientUtil.GetBoolValue("Command5", SynoLin.Properties.Settings.Default.Command5);
            textBoxButton5.Text = _clientUtil.GetStrValue("Command5Name", SynoLin.Properties.Settings.Default.Command5Name);
            comboBoxButton5.Items.Clear();
            foreach (string macroName in macro)
            {
                comboBoxButton5.Items.Add(macroName);
                if (_clientUtil.GetStrValue("Command5Macro", SynoLin.Properties.Settings.Default.Command5Macro).Equals(macroName))
                {
                    comboBoxButton5.Text = macroName;
                }
            }
            textBoxButton5.Enabled = checkBoxButton5.Checked;
            comboBoxButton5.Enabled = checkBoxButton5.Checked;

            //Tab3
            checkBoxAT870.Checked = _clientUtil.GetBoolValue("AT870", SynoLin.Properties.Settings.Default.AT870);
            // Display and power settings are stored as combo box indexes and assigned directly, so
            // a stored value outside a combo box's item range makes SelectedIndex throw
            // ArgumentOutOfRangeException.
            comboBox5.SelectedIndex = _clientUtil.GetIntValue("AT870Disp1", SynoLin.Properties.Settings.Default.AT870Disp1);
            comboBox6.SelectedIndex = _clientUtil.GetIntValue("AT870Disp2", SynoLin.Properties.Settings.Default.AT870Disp2);
            checkBoxAT870Wifi.Checked = _clientUtil.GetBoolValue("AT870Wifi", SynoLin.Properties.Settings.Default.AT870Wifi);
            textBoxAT870WifiIP.Text = _clientUtil.GetStrValue("AT870WifiIP", SynoLin.Properties.Settings.Default.AT870WifiIP);

            //Tab4
            checkBoxMorphic.Checked = _clientUtil.GetBoolValue("Morphic", SynoLin.Properties.Settings.Default.Morphic);
            comboBox24.SelectedIndex = _clientUtil.GetIntValue("MorphicDisp1", SynoLin.Properties.Settings.Default.MorphicDisp1);
            comboBox23.SelectedIndex = _clientUtil.GetIntValue("MorphicDisp2", SynoLin.Properties.Settings.Default.MorphicDisp2);
            checkBoxWifiMorphic.Checked = _clientUtil.GetBoolValue("MorphicWifi", SynoLin.Properties.Settings.Default.MorphicWifi);
            textBoxMorphicWifiIP.Text = _clientUtil.GetStrValue("MorphicWifiIP", SynoLin.Properties.Settings.Default.MorphicWifiIP);

            //Tab5
            checkBoxDENSO.Checked = _clientUtil.GetBoolValue("DENSO", SynoLin.Properties.Settings.Default.DENSO);
            comboBox31.SelectedIndex = _clientUtil.GetIntValue("DENSODisp1", SynoLin.Properties.Settings.Default.DENSODisp1);
            comboBox30.SelectedIndex = _clientUtil.GetIntValue("DENSODisp2", SynoLin.Properties.Settings.Default.DENSODisp2);
            checkBoxWifiDENSO.Checked = _clientUtil.GetBoolValue("DENSOWifi", SynoLin.Properties.Settings.Default.DENSOWifi);
            textBoxDENSOWifiIP.Text = _clientUtil.GetStrValue("DENSOWifiIP", SynoLin.Properties.Settings.Default.DENSOWifiIP);

            //Tab6
            checkBoxKDC200.Checked = _clientUtil.GetBoolValue("KDC200", SynoLin.Properties.Settings.Default.KDC200);
            comboBox9.SelectedIndex = _clientUtil.GetIntValue("KDC200Disp1", SynoLin.Properties.Settings.Default.KDC200Disp1);
            // FeliCa and its hash option sit on the KDC200 tab. The hash key text is copied as
            // stored.
            checkBoxFeliCa.Checked = _clientUtil.GetBoolValue("FeliCa", SynoLin.Properties.Settings.Default.FeliCa);
            checkBoxHash.Checked = _clientUtil.GetBoolValue("FeliCaHash", SynoLin.Properties.Settings.Default.FeliCaHash);
            textBoxHash.Text = _clientUtil.GetStrValue("FeliCaHashKey", SynoLin.Properties.Settings.Default.FeliCaHashKey);

            //Tab7
            checkBoxMRFID.Checked = _clientUtil.GetBoolValue("MRFID", SynoLin.Properties.Settings.Default.MRFID);

            //Tab8
            checkBoxACS.Checked = _clientUtil.GetBoolValue("ACS", SynoLin.Properties.Settings.Default.ACS);
            // The ACS NDEF mode is a combo box index, and its lock flag and hash key are separate
            // store values.
            comboBoxACRNDEF.SelectedIndex = _clientUtil.GetIntValue("ACRNDEF", SynoLin.Properties.Settings.Default.ACRNDEF);
            checkBoxNDEFLock.Checked = _clientUtil.GetBoolValue("ACRNDEFLock", SynoLin.Properties.Settings.Default.ACRNDEFLock);
            checkBoxHashACS.Checked = _clientUtil.GetBoolValue("ACSHash", SynoLin.Properties.Settings.Default.ACSHash);
            textBoxHashACS.Text = _clientUtil.GetStrValue("ACSHashKey", SynoLin.Properties.Settings.Default.ACSHashKey);

            //Tab9
            checkBoxTOKIN.Checked = _clientUtil.GetBoolValue("TOKIN", SynoLin.Properties.Settings.Default.TOKIN);
            comboBoxTOKINNDEF.SelectedIndex = _clientUtil.GetIntValue("TOKINNDEF", SynoLin.Properties.Settings.Default.TOKINNDEF);
            checkBoxTOKINNDEFLock.Checked = _clientUtil.GetBoolValue("TOKINNDEFLock", SynoLin.Properties.Settings.Default.TOKINNDEFLock);

            //Tab10
            checkBoxASI4300.Checked = _clientUtil.GetBoolValue("ASI4300", SynoLin.Properties.Settings.Default.ASI4300);

            //Tab11
            checkBoxImpinj.Checked = _clientUtil.GetBoolValue("Impinj", SynoLin.Properties.Settings.Default.Impinj);
            textBoxImpinjIP.Text = _clientUtil.GetStrValue("ImpinjIP", SynoLin.Properties.Settings.Default.ImpinjIP);
            comboBoxImpinjPow.SelectedIndex = _clientUtil.GetIntValue("ImpinjPow", SynoLin.Properties.Settings.Default.ImpinjPow);
            comboBoxImpinjReaderMode.SelectedIndex = _clientUtil.GetIntValue("ImpinjReaderMode", SynoLin.Properties.Settings.Default.ImpinjReaderMode);
            comboBoxImpinjSearchMode.SelectedIndex = _clientUtil.GetIntValue("ImpinjSearchMode", SynoLin.Properties.Settings.Default.ImpinjSearchMode);
            comboBoxImpinjSession.SelectedIndex = _clientUtil.GetIntValue("ImpinjSession", SynoLin.Properties.Settings.Default.ImpinjSession);
            // The tag population is stored as an integer and shown as text in a text box.
            textBoxImpinjTagPopulation.Text = _clientUtil.GetIntValue("ImpinjTagPopulation", SynoLin.Properties.Settings.Default.ImpinjTagPopulation).ToString();
            checkBoxImpinjFreq1.Checked = _clientUtil.GetBoolValue("ImpinjFreq1", SynoLin.Properties.Settings.Default.ImpinjFreq1);
            checkBoxImpinjFreq2.Checked = _clientUtil.GetBoolValue("ImpinjFreq2", SynoLin.Properties.Settings.Default.ImpinjFreq2);
            checkBoxImpinjFreq3.Checked = _clientUtil.GetBoolValue("ImpinjFreq3", SynoLin.Properties.Settings.Default.ImpinjFreq3);
            checkBoxImpinjFreq4.Checked = _clientUtil.GetBoolValue("ImpinjFreq4", SynoLin.Properties.Settings.Default.ImpinjFreq4);

            //Tab12
            checkBoxAlien.Checked = _clientUtil.GetBoolValue("Alien", SynoLin.Properties.Settings.Default.Alien);
            textBoxAlienIP.Text = _clientUtil.GetStrValue("AlienIP", SynoLin.Properties.Settings.Default.AlienIP);

            // A stored Alien power index that is past the end of the combo box list is first
            // written back to the store as "0" and then read again. For example, with five entries
            // and a stored 7, the store gets "0" and index 0 is selected. This write happens when
            // the form opens, even if it is later cancelled.
            if (_clientUtil.GetIntValue("AlienPow", SynoLin.Properties.Settings.Default.AlienPow) >= comboBoxAlienPow.Items.Count)
            {
                _clientUtil.SetConfigValue("AlienPow", "0");
            }
            comboBoxAlienPow.SelectedIndex = _clientUtil.GetIntValue("AlienPow", SynoLin.Properties.Settings.Default.AlienPow); 

            //Tab13
            checkBoxBALTECH.Checked = _clientUtil.GetBoolValue("BALTECH", SynoLin.Properties.Settings.Default.BALTECH);
            checkBoxBALTECH1.Checked = _clientUtil.GetBoolValue("BALTECH15693", SynoLin.Properties.Settings.Default.BALTECH15693);
            checkBoxBALTECH2.Checked = _clientUtil.GetBoolValue("BALTECH14443", SynoLin.Properties.Settings.Default.BALTECH14443);

            //Tab14
            checkBoxMurataUHF.Checked = _clientUtil.GetBoolValue("MurataUHF", SynoLin.Properties.Settings.Default.MurataUHF);
            // Murata UHF power is applied only when the stored value is between 0 and 18. Any
            // other value leaves the combo box without a selection from the store.
            if (_clientUtil.GetIntValue("MurataUHFPow", SynoLin.Properties.Settings.Default.MurataUHFPow) >= 0 && _clientUtil.GetIntValue("MurataUHFPow", SynoLin.Properties.Settings.Default.MurataUHFPow) <= 18)
            {
                comboBoxMurataUHFPow.SelectedIndex = _clientUtil.GetIntValue("MurataUHFPow", SynoLin.Properties.Settings.Default.MurataUHFPow);
            }

            //Tab15
            checkBoxBlaster.Checked = _clientUtil.GetBoolValue("Blaster", SynoLin.Properties.Settings.Default.Blaster);
            comboBoxBlasterPow.SelectedIndex = _clientUtil.GetIntValue("BlasterPow", SynoLin.Properties.Settings.Default.BlasterPow);

            //Tab16
            checkBoxAT388.Checked = _clientUtil.GetBoolValue("AT388", SynoLin.Properties.Settings.Default.AT388);
            comboBoxAT388Pow.SelectedIndex = _clientUtil.GetIntValue("AT388Pow", SynoLin.Properties.Settings.Default.AT388Pow);

            //Tab17
            checkBoxATD100.Checked = _clientUtil.GetBoolValue("ATD100", SynoLin.Properties.Settings.Default.ATD100);
            comboBoxATD100Pow.SelectedIndex = _clientUtil.GetIntValue("ATD100Pow", SynoLin.Properties.Settings.Default.ATD100Pow);
            checkBoxATD100Buzzer.Checked = _clientUtil.GetBoolValue("ATD100Buzzer", SynoLin.Properties.Settings.Default.ATD100Buzzer);

            //Tab18
            checkBoxStix.Checked = _clientUtil.GetBoolValue("Stix", SynoLin.Properties.Settings.Default.Stix);
            comboBoxStixPow.SelectedIndex = _clientUtil.GetIntValue("StixPow", SynoLin.Properties.Settings.Default.StixPow);

            //Tab19
            checkBoxDENSO2.Checked = _clientUtil.GetBoolValue("UR30", SynoLin.Properties.Settings.Default.UR30);
            // The UR30 store keys fill the controls named DENSO2.
            comboBoxDENSO2Pow.SelectedIndex = _clientUtil.GetIntValue("UR30Pow", SynoLin.Properties.Settings.Default.UR30Pow);
            checkBoxDENSO2Trigger.Checked = _clientUtil.GetBoolValue("UR30Trigger", SynoLin.Properties.Settings.Default.UR30Trigger);

            //Tab20
            checkBoxMASPRO.Checked = _clientUtil.GetBoolValue("MASPRO", SynoLin.Properties.Settings.Default.MASPRO);
            comboBoxMASPROPOW.SelectedIndex = _clientUtil.GetIntValue("MASPROPow", SynoLin.Properties.Settings.Default.MASPROPow);

            //Tab21
            checkBoxAndroid.Checked = _clientUtil.GetBoolValue("Android", SynoLin.Properties.Settings.Default.Android);
            comboBoxAndroidDisp1.SelectedIndex = _clientUtil.GetIntValue("AndroidDisp1", SynoLin.Properties.Settings.Default.AndroidDisp1);
            comboBoxAndroidDisp2.SelectedIndex = _clientUtil.GetIntValue("AndroidDisp2", SynoLin.Properties.Settings.Default.AndroidDisp2);
            checkBoxAndroidWifi.Checked = _clientUtil.GetBoolValue("AndroidWifi", SynoLin.Properties.Settings.Default.AndroidWifi);
            textBoxAndroidWifiIP.Text = _clientUtil.GetStrValue("AndroidWifiIP", SynoLin.Properties.Settings.Default.AndroidWifiIP);

            //Tab22
            checkBoxNR800.Checked = _clientUtil.GetBoolValue("NR800", SynoLin.Properties.Settings.Default.NR800);
            comboBoxNR800Pow.SelectedIndex = _clientUtil.GetIntValue("NR800Pow", SynoLin.Properties.Settings.Default.NR800Pow);

            //Tab23
            checkBoxATM2000.Checked = _clientUtil.GetBoolValue("ATM2000", SynoLin.Properties.Settings.Default.ATM2000);
            comboBoxATM2000Pow.SelectedIndex = _clientUtil.GetIntValue("ATM2000Pow", SynoLin.Properties.Settings.Default.ATM2000Pow);

            //Tab24
            checkBoxZebraPrinter.Checked = _clientUtil.GetBoolValue("ZebraPrinter", SynoLin.Properties.Settings.Default.ZebraPrinter);
            // The WMI Win32_Printer query lists the printers installed on this machine. The result
            // collection is fetched once and enumerated twice, first for the Zebra printer list
            // and then for the D81R printer list.
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("Select * from Win32_Printer");
            ManagementObjectCollection queryCollection = searcher.Get();
            comboBoxZebraPrinter.Items.Clear();
            foreach (ManagementObject mo in queryCollection)
            {
                // Every printer name is added, and the entry whose name equals the stored
                // ZebraPrinterName exactly is selected. If no name matches, the combo box keeps no
                // selection.
                comboBoxZebraPrinter.Items.Add((string)mo["Name"]);
                if (((string)mo["Name"]).Equals(_clientUtil.GetStrValue("ZebraPrinterName", SynoLin.Properties.Settings.Default.ZebraPrinterName)))
                {
                    comboBoxZebraPrinter.SelectedIndex = comboBoxZebraPrinter.Items.Count - 1;
                }
            }
            checkBoxZebraEncode.Checked = _clientUtil.GetBoolValue("ZebraPrinterEncode", SynoLin.Properties.Settings.Default.ZebraPrinterEncode);
            checkBoxZebraASCII.Checked = _clientUtil.GetBoolValue("ZebraPrinterASCII", SynoLin.Properties.Settings.Default.ZebraPrinterASCII);
            comboBoxZebraEncode.SelectedIndex = _clientUtil.GetIntValue("ZebraPrinterWrite", SynoLin.Properties.Settings.Default.ZebraPrinterWrite);
            comboBoxZebraReadEPC.SelectedIndex = _clientUtil.GetIntValue("ZebraPrinterRead", SynoLin.Properties.Settings.Default.ZebraPrinterRead);

            // The stored ZPL template holds line breaks as backslash and n. Replace turns them
            // into CRLF, so the multi-line text box shows one command per line.
            textBoxZPL.Text = _clientUtil.GetStrValue("ZebraZPL", SynoLin.Properties.Settings.Default.ZebraZPL).Replace("\\n", "\r\n");

            checkBoxD81RPrinter.Checked = _clientUtil.GetBoolValue("D81RPrinter", SynoLin.Properties.Settings.Default.D81RPrinter);
            comboBoxD81RPrinter.Items.Clear();
            foreach (ManagementObject mo in queryCollection)
            {
                comboBoxD81RPrinter.Items.Add((string)mo["Name"]);
                // D81R selection works like the Zebra list, but against the D81RPrinterName key.
                if (((string)mo["Name"]).Equals(_clientUtil.GetStrValue("D81RPrinterName", SynoLin.Properties.Settings.Default.D81RPrinterName)))
                {
                    comboBoxD81RPrinter.SelectedIndex = comboBoxD81RPrinter.Items.Count - 1;
                }
            }
            checkBoxD81REncode.Checked = _clientUtil.GetBoolValue("D81RPrinterEncode", SynoLin.Properties.Settings.Default.D81RPrinterEncode);
            checkBoxD81RASCII.Checked = _clientUtil.GetBoolValue("D81RPrinterASCII", SynoLin.Properties.Settings.Default.D81RPrinterASCII);
            comboBoxD81REncode.SelectedIndex = _clientUtil.GetIntValue("D81RPrinterWrite", SynoLin.Properties.Settings.Default.D81RPrinterWrite);
            comboBoxD81RReadEPC.SelectedIndex = _clientUtil.GetIntValue("D81RPrinterRead", SynoLin.Properties.Settings.Default.D81RPrinterRead);

            textBoxD81RZPL.Text = _clientUtil.GetStrValue("D81RPrinterZPL", SynoLin.Properties.Settings.Default.D81RPrinterZPL).Replace("\\n", "\r\n");

            //Tab25
            checkBoxTELRIVIAPrinter.Checked = _clientUtil.GetBoolValue("TELRIVIAPrinter", SynoLin.Properties.Settings.Default.TELRIVIAPrinter);
            // The SATO IP address and the TELRIVIA printer flags sit on the same tab. The SBPL
            // template below gets the same backslash-n to CRLF conversion.
            textBoxSATOIPAddress.Text = _clientUtil.GetStrValue("SATOIP", SynoLin.Properties.Settings.Default.SATOIP);
            checkBoxTELRIVIAEncode.Checked = _clientUtil.GetBoolValue("TELRIVIAPrinterEncode", SynoLin.Properties.Settings.Default.TELRIVIAPrinterEncode);
            checkBoxSATOASCII.Checked = _clientUtil.GetBoolValue("TELRIVIAPrinterASCII", SynoLin.Properties.Settings.Default.TELRIVIAPrinterASCII);
            comboBoxTELRIVIAEncode.SelectedIndex = _clientUtil.GetIntValue("TELRIVIAPrinterWrite", SynoLin.Properties.Settings.Default.TELRIVIAPrinterWrite);
            comboBoxTELRIVIARead.SelectedIndex = _clientUtil.GetIntValue("TELRIVIAPrinterReadArea", SynoLin.Properties.Settings.Default.TELRIVIAPrinterReadArea);
            comboBoxTELRIVIAReadEPC.SelectedIndex = _clientUtil.GetIntValue("TELRIVIAPrinterRead", SynoLin.Properties.Settings.Default.TELRIVIAPrinterRead);
            comboBoxSATONDEF.SelectedIndex = _clientUtil.GetIntValue("SATOEM4423", SynoLin.Properties.Settings.Default.SATOEM4423);
            // The crypto key choice is stored as a combo box index and assigned without a range
            // check.
            comboBoxTELRIVIACryptoKey.SelectedIndex = _clientUtil.GetIntValue("TELRIVIACryptoKey", SynoLin.Properties.Settings.Default.TELRIVIACryptoKey);

            textBoxSBPL.Text = _clientUtil.GetStrValue("SATOSBPL", SynoLin.Properties.Settings.Default.SATOSBPL).Replace("\\n", "\r\n");

            //Tab26
            checkBoxa312.Checked = _clientUtil.GetBoolValue("A312", SynoLin.Properties.Settings.Default.A312);
            textBoxa312IP.Text = _clientUtil.GetStrValue("A312IP", SynoLin.Properties.Settings.Default.A312IP);

            // A312 power uses the same guard as Alien: an index past the list is reset to "0" in
            // the store before the combo box is set.
            if (_clientUtil.GetIntValue("A312Pow", SynoLin.Properties.Settings.Default.A312Pow) >= comboBoxa312Pow.Items.Count)
            {
                _clientUtil.SetConfigValue("A312Pow", "0");
            }
            comboBoxa312Pow.SelectedIndex = _clientUtil.GetIntValue("A312Pow", SynoLin.Properties.Settings.Default.A312Pow);

            // Tab27
            checkBoxBrotherPrinter.Checked = _clientUtil.GetBoolValue("BrotherPrinter", SynoLin.Properties.Settings.Default.BrotherPrinter);
            // The Brother printer tab follows the same pattern of IP, encode, ASCII, write and
            // read settings. Its FBPL template is converted to CRLF lines.
            textBoxBrotherIPAddress.Text = _clientUtil.GetStrValue("BrotherIP", SynoLin.Properties.Settings.Default.BrotherIP);
            checkBoxBrotherEncode.Checked = _clientUtil.GetBoolValue("BrotherPrinterEncode", SynoLin.Properties.Settings.Default.BrotherPrinterEncode);
            checkBoxBrotherASCII.Checked = _clientUtil.GetBoolValue("BrotherPrinterASCII", SynoLin.Properties.Settings.Default.BrotherPrinterASCII);
            comboBoxBrotherEncode.SelectedIndex = _clientUtil.GetIntValue("BrotherPrinterWrite", SynoLin.Properties.Settings.Default.BrotherPrinterWrite);
            comboBoxBrotherReadEPC.SelectedIndex = _clientUtil.GetIntValue("BrotherPrinterRead", SynoLin.Properties.Settings.Default.BrotherPrinterRead);

            textBoxFBPL.Text = _clientUtil.GetStrValue("BrotherFBPL", SynoLin.Properties.Settings.Default.BrotherFBPL).Replace("\\n", "\r\n");

			//Tab36
			checkBoxUTRSUN.Checked = _clientUtil.GetBoolValue("UTRSUN", SynoLin.Properties.Settings.Default.UTRSUN);
			// UTRSUN and UTRSHR store their power as direct combo box indexes, with no range
			// guard.
			comboBoxUTRSUNPow.SelectedIndex = _clientUtil.GetIntValue("UTRSUNPow", SynoLin.Properties.Settings.Default.UTRSUNPow);

			//Tab37
			checkBoxUTRSHR.Checked = _clientUtil.GetBoolValue("UTRSHR", SynoLin.Properties.Settings.Default.UTRSHR);
			comboBoxUTRSHRPow.SelectedIndex = _clientUtil.GetIntValue("UTRSHRPow", SynoLin.Properties.Settings.Default.UTRSHRPow);

			//Tab38
			checkBoxTR3.Checked = _clientUtil.GetBoolValue("TR3", SynoLin.Properties.Settings.Default.TR3);

            //Tab39
			checkBoxMR11.Checked = _clientUtil.GetBoolValue("MR11", SynoLin.Properties.Settings.Default.MR11);

			// The V780 store keys fill the controls named Omron.
			checkBoxOMRON.Checked = _clientUtil.GetBoolValue("V780", SynoLin.Properties.Settings.Default.V780);
			textBoxOmronIP.Text = _clientUtil.GetStrValue("V780IP", SynoLin.Properties.Settings.Default.V780IP);

			// V780 power gets the same reset to "0" in the store when its stored index is past the
			// end of the list.
			if (_clientUtil.GetIntValue("V780Pow", SynoLin.Properties.Settings.Default.V780Pow) >= comboBoxOmronPow.Items.Count)
			{
				_clientUtil.SetConfigValue("V780Pow", "0");
			}
			comboBoxOmronPow.SelectedIndex = _clientUtil.GetIntValue("V780Pow", SynoLin.Properties.Settings.Default.V780Pow);

            //Tab28
            checkBoxSound.Checked = _clientUtil.GetBoolValue("SoundOff", SynoLin.Properties.Settings.Default.SoundOff);

            // This must stay the last statement. Any control assigned after this line would be
            // treated as changed by the user rather than loaded from the store.
            this._afterSetting = true;
        }
    }
}
