/*
 * Builds the settings form by creating every control, loading each one's localized layout, text
 * and tooltip from the form's resources, wiring its event handlers, and nesting it into tab pages,
 * group boxes and the form. Layout is suspended on every container before any property is set, and
 * resumed (with EndInit on picture boxes) only after the whole tree is built. Each type-specific
 * helper first calls ApplyControlResources, then adds its own defaults.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SynoLin
{
    public partial class SettingForm : Form
    {
        private void InitializeComponent()
        {
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(SettingForm));
            this.checkBox1 = new CheckBox();
            this.button1 = new Button();
            this.button2 = new Button();
            this.button3 = new Button();
            this.label4 = new Label();
            this.label5 = new Label();
            this.checkBox2 = new CheckBox();
            this.checkBox4 = new CheckBox();
            this.toolTip1 = new ToolTip(this.components);
            this.checkBoxWidth = new CheckBox();
            this.checkBoxTime = new CheckBox();
            this.checkBoxChangeBC = new CheckBox();
            this.checkBoxMacro1 = new CheckBox();
            this.checkBoxMacro2 = new CheckBox();
            this.checkBoxMacro3 = new CheckBox();
            this.checkBoxDupIgnore = new CheckBox();
            this.comboBoxStartUp = new ComboBox();
            this.checkBoxHash = new CheckBox();
            this.textBoxHash = new TextBox();
            this.checkBoxMacro4 = new CheckBox();
            this.checkBoxMacro5 = new CheckBox();
            this.groupBox5 = new GroupBox();
            this.comboBoxButton5 = new ComboBox();
            this.textBoxButton5 = new TextBox();
            this.checkBoxButton5 = new CheckBox();
            this.comboBoxButton4 = new ComboBox();
            this.textBoxButton4 = new TextBox();
            this.checkBoxButton4 = new CheckBox();
            this.comboBoxButton3 = new ComboBox();
            this.textBoxButton3 = new TextBox();
            this.checkBoxButton3 = new CheckBox();
            this.comboBoxButton2 = new ComboBox();
            this.textBoxButton2 = new TextBox();
            this.checkBoxButton2 = new CheckBox();
            this.comboBoxButton1 = new ComboBox();
            this.textBoxButton1 = new TextBox();
            this.checkBoxButton1 = new CheckBox();
            this.textBoxHashACS = new TextBox();
            this.checkBoxHashACS = new CheckBox();
            this.checkBoxNDEFLock = new CheckBox();
            this.checkBoxTOKINNDEFLock = new CheckBox();
            this.checkBoxAT870Wifi = new CheckBox();
            this.tabControl1 = new TabControl();
            this.tabPage15 = new TabPage();
            this.label49 = new Label();
            this.label48 = new Label();
            this.pictureBox17 = new PictureBox();
            this.pictureBox18 = new PictureBox();
            this.comboBoxAlienPow = new ComboBox();
            this.label44 = new Label();
            this.textBoxAlienIP = new TextBox();
            this.label45 = new Label();
            this.checkBoxAlien = new CheckBox();
            this.tabPage37 = new TabPage();
            this.textBoxAndroidWifiIP = new TextBox();
            this.checkBoxAndroidWifi = new CheckBox();
            this.comboBoxAndroidDisp2 = new ComboBox();
            this.comboBoxAndroidDisp1 = new ComboBox();
            this.label87 = new Label();
            this.label88 = new Label();
            this.checkBoxAndroid = new CheckBox();
            this.label89 = new Label();
            this.comboBoxAndroidPort = new ComboBox();
            this.pictureBox36 = new PictureBox();
            this.tabPage5 = new TabPage();
            this.textBoxAT870WifiIP = new TextBox();
            this.comboBox6 = new ComboBox();
            this.comboBox5 = new ComboBox();
            this.label25 = new Label();
            this.label24 = new Label();
            this.checkBoxAT870 = new CheckBox();
            this.label23 = new Label();
            this.comboBox4 = new ComboBox();
            this.pictureBox5 = new PictureBox();
            this.tabPage27 = new TabPage();
            this.pictureBox30 = new PictureBox();
            this.comboBoxBlasterPow = new ComboBox();
            this.label77 = new Label();
            this.checkBoxBlaster = new CheckBox();
            this.label76 = new Label();
            this.comboBox34 = new ComboBox();
            this.tabPage28 = new TabPage();
            this.pictureBox31 = new PictureBox();
            this.comboBoxAT388Pow = new ComboBox();
            this.label78 = new Label();
            this.checkBoxAT388 = new CheckBox();
            this.label79 = new Label();
            this.comboBox36 = new ComboBox();
            this.tabPage31 = new TabPage();
            this.checkBoxATD100Buzzer = new CheckBox();
            this.comboBoxATD100Pow = new ComboBox();
            this.label83 = new Label();
            this.checkBoxATD100 = new CheckBox();
            this.label84 = new Label();
            this.comboBox38 = new ComboBox();
            this.pictureBox34 = new PictureBox();
            this.tabPage48 = new TabPage();
            this.pictureBox51 = new PictureBox();
            this.comboBoxUTRSUNPow = new ComboBox();
            this.label134 = new Label();
            this.checkBoxUTRSUN = new CheckBox();
            this.label135 = new Label();
            this.comboBoxUTRSUNPort = new ComboBox();
            this.tabPage49 = new TabPage();
            this.pictureBox52 = new PictureBox();
            this.comboBoxUTRSHRPow = new ComboBox();
            this.label136 = new Label();
            this.checkBoxUTRSHR = new CheckBox();
            this.label137 = new Label();
            this.comboBoxUTRSHRPort = new ComboBox();
            this.tabPage50 = new TabPage();
            this.pictureBox53 = new PictureBox();
            this.checkBoxTR3 = new CheckBox();
            this.label138 = new Label();
            this.comboBoxTR3Port = new ComboBox();
            this.tabPage1 = new TabPage();
            this.checkBoxMR11 = new CheckBox();
            this.label1 = new Label();
            this.comboBoxMR11Port = new ComboBox();
            this.pictureBox1 = new PictureBox();
            this.tabPage26 = new TabPage();
            this.comboBoxMurataUHFPow = new ComboBox();
            this.label75 = new Label();
            this.checkBoxMurataUHF = new CheckBox();
            this.pictureBox29 = new PictureBox();
            this.tabPage32 = new TabPage();
            this.label117 = new Label();
            this.pictureBox35 = new PictureBox();
            this.comboBoxMASPROPOW = new ComboBox();
            this.label86 = new Label();
            this.checkBoxMASPRO = new CheckBox();
            this.label85 = new Label();
            this.comboBox37 = new ComboBox();
            this.tabPage43 = new TabPage();
            this.label118 = new Label();
            this.comboBoxATM2000Pow = new ComboBox();
            this.label115 = new Label();
            this.checkBoxATM2000 = new CheckBox();
            this.label116 = new Label();
            this.comboBoxATM2000Port = new ComboBox();
            this.pictureBox46 = new PictureBox();
            this.tabPage20 = new TabPage();
            this.textBoxMorphicWifiIP = new TextBox();
            this.checkBoxWifiMorphic = new CheckBox();
            this.comboBox23 = new ComboBox();
            this.comboBox24 = new ComboBox();
            this.label60 = new Label();
            this.label61 = new Label();
            this.checkBoxMorphic = new CheckBox();
            this.label62 = new Label();
            this.comboBox25 = new ComboBox();
            this.pictureBox23 = new PictureBox();
            this.tabPage29 = new TabPage();
            this.pictureBox32 = new PictureBox();
            this.comboBoxStixPow = new ComboBox();
            this.label80 = new Label();
            this.checkBoxStix = new CheckBox();
            this.tabPage18 = new TabPage();
            this.textBoxDENSOWifiIP = new TextBox();
            this.checkBoxWifiDENSO = new CheckBox();
            this.comboBox30 = new ComboBox();
            this.comboBox31 = new ComboBox();
            this.label70 = new Label();
            this.label71 = new Label();
            this.checkBoxDENSO = new CheckBox();
            this.label58 = new Label();
            this.comboBox21 = new ComboBox();
            this.pictureBox21 = new PictureBox();
            this.tabPage30 = new TabPage();
            this.checkBoxDENSO2Trigger = new CheckBox();
            this.comboBoxDENSO2Pow = new ComboBox();
            this.label82 = new Label();
            this.checkBoxDENSO2 = new CheckBox();
            this.label81 = new Label();
            this.comboBox35 = new ComboBox();
            this.pictureBox33 = new PictureBox();
            this.tabPage2 = new TabPage();
            this.label7 = new Label();
            this.pictureBox2 = new PictureBox();
            this.label2 = new Label();
            this.label3 = new Label();
            this.comboBoxOmronPow = new ComboBox();
            this.label6 = new Label();
            this.textBoxOmronIP = new TextBox();
            this.checkBoxOMRON = new CheckBox();
            this.tabPage46 = new TabPage();
            this.buttona312Search = new Button();
            this.label126 = new Label();
            this.label127 = new Label();
            this.pictureBox49 = new PictureBox();
            this.comboBoxa312Pow = new ComboBox();
            this.label128 = new Label();
            this.textBoxa312IP = new TextBox();
            this.label129 = new Label();
            this.checkBoxa312 = new CheckBox();
            this.tabPage40 = new TabPage();
            this.pictureBox43 = new PictureBox();
            this.comboBoxNR800Pow = new ComboBox();
            this.label16 = new Label();
            this.checkBoxNR800 = new CheckBox();
            this.label17 = new Label();
            this.comboBoxNR800Port = new ComboBox();
            this.tabPage7 = new TabPage();
            this.pictureBox7 = new PictureBox();
            this.comboBox9 = new ComboBox();
            this.label28 = new Label();
            this.checkBoxKDC200 = new CheckBox();
            this.label29 = new Label();
            this.comboBox10 = new ComboBox();
            this.tabPage11 = new TabPage();
            this.pictureBox13 = new PictureBox();
            this.checkBoxMRFID = new CheckBox();
            this.label36 = new Label();
            this.comboBox14 = new ComboBox();
            this.tabPage8 = new TabPage();
            this.label57 = new Label();
            this.comboBoxACRNDEF = new ComboBox();
            this.label30 = new Label();
            this.checkBoxACS = new CheckBox();
            this.pictureBox10 = new PictureBox();
            this.tabPage21 = new TabPage();
            this.label63 = new Label();
            this.comboBoxTOKINNDEF = new ComboBox();
            this.checkBoxTOKIN = new CheckBox();
            this.pictureBox24 = new PictureBox();
            this.tabPage3 = new TabPage();
            this.pictureBox9 = new PictureBox();
            this.label18 = new Label();
            this.checkBoxFeliCa = new CheckBox();
            this.tabPage10 = new TabPage();
            this.pictureBox11 = new PictureBox();
            this.checkBoxASI4300 = new CheckBox();
            this.label35 = new Label();
            this.comboBox13 = new ComboBox();
            this.tabPage24 = new TabPage();
            this.checkBoxBALTECH2 = new CheckBox();
            this.label73 = new Label();
            this.checkBoxBALTECH1 = new CheckBox();
            this.checkBoxBALTECH = new CheckBox();
            this.label72 = new Label();
            this.comboBox32 = new ComboBox();
            this.pictureBox27 = new PictureBox();
            this.tabPage9 = new TabPage();
            this.pictureBox12 = new PictureBox();
            this.checkBoxImpinjFreq4 = new CheckBox();
            this.checkBoxImpinjFreq3 = new CheckBox();
            this.label114 = new Label();
            this.checkBoxImpinjFreq2 = new CheckBox();
            this.checkBoxImpinjFreq1 = new CheckBox();
            this.textBoxImpinjTagPopulation = new TextBox();
            this.label113 = new Label();
            this.comboBoxImpinjSession = new ComboBox();
            this.label112 = new Label();
            this.comboBoxImpinjSearchMode = new ComboBox();
            this.label69 = new Label();
            this.comboBoxImpinjReaderMode = new ComboBox();
            this.label68 = new Label();
            this.label52 = new Label();
            this.label53 = new Label();
            this.comboBoxImpinjPow = new ComboBox();
            this.label34 = new Label();
            this.textBoxImpinjIP = new TextBox();
            this.label33 = new Label();
            this.checkBoxImpinj = new CheckBox();
            this.tabPage39 = new TabPage();
            this.label109 = new Label();
            this.comboBoxZebraReadEPC = new ComboBox();
            this.checkBoxZebraEncode = new CheckBox();
            this.label108 = new Label();
            this.checkBoxZebraASCII = new CheckBox();
            this.comboBoxZebraEncode = new ComboBox();
            this.textBoxZPL = new TextBox();
            this.label106 = new Label();
            this.comboBoxZebraPrinter = new ComboBox();
            this.label105 = new Label();
            this.checkBoxZebraPrinter = new CheckBox();
            this.pictureBox42 = new PictureBox();
            this.tabPage42 = new TabPage();
            this.label125 = new Label();
            this.comboBoxTELRIVIACryptoKey = new ComboBox();
            this.comboBoxTELRIVIARead = new ComboBox();
            this.textBoxSATOIPAddress = new TextBox();
            this.label110 = new Label();
            this.label111 = new Label();
            this.comboBoxSATONDEF = new ComboBox();
            this.label38 = new Label();
            this.comboBoxTELRIVIAReadEPC = new ComboBox();
            this.checkBoxTELRIVIAEncode = new CheckBox();
            this.label39 = new Label();
            this.checkBoxSATOASCII = new CheckBox();
            this.comboBoxTELRIVIAEncode = new ComboBox();
            this.textBoxSBPL = new TextBox();
            this.label107 = new Label();
            this.checkBoxTELRIVIAPrinter = new CheckBox();
            this.pictureBox45 = new PictureBox();
            this.tabPage47 = new TabPage();
            this.label131 = new Label();
            this.comboBoxBrotherReadEPC = new ComboBox();
            this.checkBoxBrotherEncode = new CheckBox();
            this.label132 = new Label();
            this.checkBoxBrotherASCII = new CheckBox();
            this.comboBoxBrotherEncode = new ComboBox();
            this.textBoxFBPL = new TextBox();
            this.label133 = new Label();
            this.pictureBox50 = new PictureBox();
            this.textBoxBrotherIPAddress = new TextBox();
            this.label130 = new Label();
            this.checkBoxBrotherPrinter = new CheckBox();
            this.tabPage4 = new TabPage();
            this.pictureBox3 = new PictureBox();
            this.label8 = new Label();
            this.comboBoxD81RReadEPC = new ComboBox();
            this.checkBoxD81REncode = new CheckBox();
            this.label9 = new Label();
            this.checkBoxD81RASCII = new CheckBox();
            this.comboBoxD81REncode = new ComboBox();
            this.textBoxD81RZPL = new TextBox();
            this.label13 = new Label();
            this.comboBoxD81RPrinter = new ComboBox();
            this.label14 = new Label();
            this.checkBoxD81RPrinter = new CheckBox();
            this.groupBox1 = new GroupBox();
            this.label10 = new Label();
            this.comboBoxMacro1 = new ComboBox();
            this.groupBox2 = new GroupBox();
            this.label20 = new Label();
            this.comboBoxMacro4 = new ComboBox();
            this.label11 = new Label();
            this.comboBoxMacro2 = new ComboBox();
            this.groupBox3 = new GroupBox();
            this.label21 = new Label();
            this.comboBoxMacro5 = new ComboBox();
            this.label12 = new Label();
            this.comboBoxMacro3 = new ComboBox();
            this.radioButtonTime2 = new RadioButton();
            this.radioButtonTime1 = new RadioButton();
            this.groupBox4 = new GroupBox();
            this.checkBoxSound = new CheckBox();
            this.groupBox5.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.tabPage15.SuspendLayout();
            ((ISupportInitialize)this.pictureBox17).BeginInit();
            ((ISupportInitialize)this.pictureBox18).BeginInit();
            this.tabPage37.SuspendLayout();
            ((ISupportInitialize)this.pictureBox36).BeginInit();
            this.tabPage5.SuspendLayout();
            ((ISupportInitialize)this.pictureBox5).BeginInit();
            this.tabPage27.SuspendLayout();
            ((ISupportInitialize)this.pictureBox30).BeginInit();
            this.tabPage28.SuspendLayout();
            ((ISupportInitialize)this.pictureBox31).BeginInit();
            this.tabPage31.SuspendLayout();
            ((ISupportInitialize)this.pictureBox34).BeginInit();
            this.tabPage48.SuspendLayout();
            ((ISupportInitialize)this.pictureBox51).BeginInit();
            this.tabPage49.SuspendLayout();
            ((ISupportInitialize)this.pictureBox52).BeginInit();
            this.tabPage50.SuspendLayout();
            ((ISupportInitialize)this.pictureBox53).BeginInit();
            this.tabPage1.SuspendLayout();
            ((ISupportInitialize)this.pictureBox1).BeginInit();
            this.tabPage26.SuspendLayout();
            ((ISupportInitialize)this.pictureBox29).BeginInit();
            this.tabPage32.SuspendLayout();
            ((ISupportInitialize)this.pictureBox35).BeginInit();
            this.tabPage43.SuspendLayout();
            ((ISupportInitialize)this.pictureBox46).BeginInit();
            this.tabPage20.SuspendLayout();
            ((ISupportInitialize)this.pictureBox23).BeginInit();
            this.tabPage29.SuspendLayout();
            ((ISupportInitialize)this.pictureBox32).BeginInit();
            this.tabPage18.SuspendLayout();
            ((ISupportInitialize)this.pictureBox21).BeginInit();
            this.tabPage30.SuspendLayout();
            ((ISupportInitialize)this.pictureBox33).BeginInit();
            this.tabPage2.SuspendLayout();
            ((ISupportInitialize)this.pictureBox2).BeginInit();
            this.tabPage46.SuspendLayout();
            ((ISupportInitialize)this.pictureBox49).BeginInit();
            this.tabPage40.SuspendLayout();
            ((ISupportInitialize)this.pictureBox43).BeginInit();
            this.tabPage7.SuspendLayout();
            ((ISupportInitialize)this.pictureBox7).BeginInit();
            this.tabPage11.SuspendLayout();
            ((ISupportInitialize)this.pictureBox13).BeginInit();
            this.tabPage8.SuspendLayout();
            ((ISupportInitialize)this.pictureBox10).BeginInit();
            this.tabPage21.SuspendLayout();
            ((ISupportInitialize)this.pictureBox24).BeginInit();
            this.tabPage3.SuspendLayout();
            ((ISupportInitialize)this.pictureBox9).BeginInit();
            this.tabPage10.SuspendLayout();
            ((ISupportInitialize)this.pictureBox11).BeginInit();
            this.tabPage24.SuspendLayout();
            ((ISupportInitialize)this.pictureBox27).BeginInit();
            this.tabPage9.SuspendLayout();
            ((ISupportInitialize)this.pictureBox12).BeginInit();
            this.tabPage39.SuspendLayout();
            ((ISupportInitialize)this.pictureBox42).BeginInit();
            this.tabPage42.SuspendLayout();
            ((ISupportInitialize)this.pictureBox45).BeginInit();
            this.tabPage47.SuspendLayout();
            ((ISupportInitialize)this.pictureBox50).BeginInit();
            this.tabPage4.SuspendLayout();
            ((ISupportInitialize)this.pictureBox3).BeginInit();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.SuspendLayout();

            // General options
            this.ApplyCheckBoxResources(resources, this.checkBox1, "checkBox1");
            this.checkBox1.Checked = true;
            this.checkBox1.CheckState = CheckState.Checked;
            this.ApplyControlResources(resources, this.button1, "button1");
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            this.ApplyControlResources(resources, this.button2, "button2");
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            this.ApplyControlResources(resources, this.button3, "button3");
            this.button3.UseVisualStyleBackColor = true;
            this.button3.Click += new System.EventHandler(this.button3_Click);
            this.ApplyControlResources(resources, this.label4, "label4");
            this.ApplyControlResources(resources, this.label5, "label5");
            this.label5.BorderStyle = BorderStyle.Fixed3D;
            this.ApplyCheckBoxResources(resources, this.checkBox2, "checkBox2");
            this.checkBox2.Checked = true;
            this.checkBox2.CheckState = CheckState.Checked;
            this.ApplyCheckBoxResources(resources, this.checkBox4, "checkBox4");
            this.checkBox4.Checked = true;
            this.checkBox4.CheckState = CheckState.Checked;
            this.toolTip1.AutoPopDelay = 10000;
            this.toolTip1.ForeColor = SystemColors.HotTrack;
            this.toolTip1.InitialDelay = 500;
            this.toolTip1.IsBalloon = true;
            this.toolTip1.ReshowDelay = 100;
            this.ApplyCheckBoxResources(resources, this.checkBoxWidth, "checkBoxWidth");
            this.ApplyCheckBoxResources(resources, this.checkBoxTime, "checkBoxTime");
            this.checkBoxTime.CheckedChanged += new System.EventHandler(this.checkBoxTime_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxChangeBC, "checkBoxChangeBC");
            this.checkBoxChangeBC.CheckedChanged += new System.EventHandler(this.checkBoxChangeBC_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxMacro1, "checkBoxMacro1");
            this.checkBoxMacro1.CheckedChanged += new System.EventHandler(this.checkBoxMacro1_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxMacro2, "checkBoxMacro2");
            this.checkBoxMacro2.CheckedChanged += new System.EventHandler(this.checkBoxMacro2_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxMacro3, "checkBoxMacro3");
            this.checkBoxMacro3.CheckedChanged += new System.EventHandler(this.checkBoxMacro3_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxDupIgnore, "checkBoxDupIgnore");
            this.checkBoxDupIgnore.Checked = true;
            this.checkBoxDupIgnore.CheckState = CheckState.Checked;
            this.ApplyComboBoxResources(resources, this.comboBoxStartUp, "comboBoxStartUp", 3);
            this.ApplyCheckBoxResources(resources, this.checkBoxHash, "checkBoxHash");
            this.checkBoxHash.CheckedChanged += new System.EventHandler(this.checkBoxHash_CheckedChanged);
            this.ApplyControlResources(resources, this.textBoxHash, "textBoxHash");
            this.textBoxHash.TextChanged += new System.EventHandler(this.textBoxHash_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxMacro4, "checkBoxMacro4");
            this.checkBoxMacro4.CheckedChanged += new System.EventHandler(this.checkBoxMacro4_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxMacro5, "checkBoxMacro5");
            this.checkBoxMacro5.CheckedChanged += new System.EventHandler(this.checkBoxMacro5_CheckedChanged);

            // Custom buttons
            this.ApplyGroupBoxResources(resources, this.groupBox5, "groupBox5",
                this.comboBoxButton5, this.textBoxButton5, this.checkBoxButton5,
                this.comboBoxButton4, this.textBoxButton4, this.checkBoxButton4,
                this.comboBoxButton3, this.textBoxButton3, this.checkBoxButton3,
                this.comboBoxButton2, this.textBoxButton2, this.checkBoxButton2,
                this.comboBoxButton1, this.textBoxButton1, this.checkBoxButton1);
            this.ApplyComboBoxResources(resources, this.comboBoxButton5, "comboBoxButton5", 0);
            this.ApplyControlResources(resources, this.textBoxButton5, "textBoxButton5");
            this.ApplyCheckBoxResources(resources, this.checkBoxButton5, "checkBoxButton5");
            this.checkBoxButton5.CheckedChanged += new System.EventHandler(this.checkBoxButton5_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxButton4, "comboBoxButton4", 0);
            this.ApplyControlResources(resources, this.textBoxButton4, "textBoxButton4");
            this.ApplyCheckBoxResources(resources, this.checkBoxButton4, "checkBoxButton4");
            this.checkBoxButton4.CheckedChanged += new System.EventHandler(this.checkBoxButton4_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxButton3, "comboBoxButton3", 0);
            this.ApplyControlResources(resources, this.textBoxButton3, "textBoxButton3");
            this.ApplyCheckBoxResources(resources, this.checkBoxButton3, "checkBoxButton3");
            this.checkBoxButton3.CheckedChanged += new System.EventHandler(this.checkBoxButton3_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxButton2, "comboBoxButton2", 0);
            this.ApplyControlResources(resources, this.textBoxButton2, "textBoxButton2");
            this.ApplyCheckBoxResources(resources, this.checkBoxButton2, "checkBoxButton2");
            this.checkBoxButton2.CheckedChanged += new System.EventHandler(this.checkBoxButton2_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxButton1, "comboBoxButton1", 0);
            this.ApplyControlResources(resources, this.textBoxButton1, "textBoxButton1");
            this.ApplyCheckBoxResources(resources, this.checkBoxButton1, "checkBoxButton1");
            this.checkBoxButton1.CheckedChanged += new System.EventHandler(this.checkBoxButton1_CheckedChanged);

            this.ApplyControlResources(resources, this.textBoxHashACS, "textBoxHashACS");
            this.textBoxHashACS.TextChanged += new System.EventHandler(this.textBoxHashACS_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxHashACS, "checkBoxHashACS");
            this.checkBoxHashACS.CheckedChanged += new System.EventHandler(this.checkBoxHashACS_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxNDEFLock, "checkBoxNDEFLock");
            this.ApplyCheckBoxResources(resources, this.checkBoxTOKINNDEFLock, "checkBoxTOKINNDEFLock");
            this.ApplyCheckBoxResources(resources, this.checkBoxAT870Wifi, "checkBoxAT870Wifi");
            this.checkBoxAT870Wifi.CheckedChanged += new System.EventHandler(this.checkBoxAT870Wifi_CheckedChanged);

            // Device tabs
            this.ApplyControlResources(resources, this.tabControl1, "tabControl1");
            this.tabControl1.Controls.AddRange(new Control[]
            {
                this.tabPage15, this.tabPage37, this.tabPage5, this.tabPage27, this.tabPage28, this.tabPage31,
                this.tabPage48, this.tabPage49, this.tabPage50, this.tabPage1, this.tabPage26, this.tabPage32,
                this.tabPage43, this.tabPage20, this.tabPage29, this.tabPage18, this.tabPage30, this.tabPage2,
                this.tabPage46, this.tabPage40, this.tabPage7, this.tabPage11, this.tabPage8, this.tabPage21,
                this.tabPage3, this.tabPage10, this.tabPage24, this.tabPage9, this.tabPage39, this.tabPage42,
                this.tabPage47, this.tabPage4
            });
            this.tabControl1.SelectedIndex = 0;

            this.ApplyTabPageResources(resources, this.tabPage15, "tabPage15",
                this.label49, this.label48, this.pictureBox17, this.pictureBox18, this.comboBoxAlienPow,
                this.label44, this.textBoxAlienIP, this.label45, this.checkBoxAlien);
            this.ApplyControlResources(resources, this.label49, "label49");
            this.ApplyControlResources(resources, this.label48, "label48");
            this.ApplyPictureBoxResources(resources, this.pictureBox17, "pictureBox17");
            this.pictureBox17.Cursor = Cursors.Hand;
            this.pictureBox17.Image = Properties.Resources.SUB;
            this.pictureBox17.Click += new System.EventHandler(this.pictureBox3_Click);
            this.ApplyPictureBoxResources(resources, this.pictureBox18, "pictureBox18");
            this.pictureBox18.Image = Properties.Resources.ALR_F800_JP3;
            this.ApplyComboBoxResources(resources, this.comboBoxAlienPow, "comboBoxAlienPow", 31);
            this.comboBoxAlienPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxAlienPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label44, "label44");
            this.ApplyControlResources(resources, this.textBoxAlienIP, "textBoxAlienIP");
            this.textBoxAlienIP.TextChanged += new System.EventHandler(this.textBoxAlienIP_TextChanged);
            this.ApplyControlResources(resources, this.label45, "label45");
            this.ApplyCheckBoxResources(resources, this.checkBoxAlien, "checkBoxAlien");
            this.checkBoxAlien.CheckedChanged += new System.EventHandler(this.checkBoxAlien_CheckedChanged);

            this.ApplyTabPageResources(resources, this.tabPage37, "tabPage37",
                this.textBoxAndroidWifiIP, this.checkBoxAndroidWifi, this.comboBoxAndroidDisp2, this.comboBoxAndroidDisp1,
                this.label87, this.label88, this.checkBoxAndroid, this.label89, this.comboBoxAndroidPort, this.pictureBox36);
            this.ApplyControlResources(resources, this.textBoxAndroidWifiIP, "textBoxAndroidWifiIP");
            this.textBoxAndroidWifiIP.TextChanged += new System.EventHandler(this.textBoxAndroidWifiIP_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxAndroidWifi, "checkBoxAndroidWifi");
            this.checkBoxAndroidWifi.CheckedChanged += new System.EventHandler(this.checkBoxAndroidWifi_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxAndroidDisp2, "comboBoxAndroidDisp2", 27);
            this.ApplyComboBoxResources(resources, this.comboBoxAndroidDisp1, "comboBoxAndroidDisp1", 27);
            this.ApplyControlResources(resources, this.label87, "label87");
            this.ApplyControlResources(resources, this.label88, "label88");
            this.ApplyCheckBoxResources(resources, this.checkBoxAndroid, "checkBoxAndroid");
            this.checkBoxAndroid.CheckedChanged += new System.EventHandler(this.checkBoxAndroid_CheckedChanged);
            this.ApplyControlResources(resources, this.label89, "label89");
            this.ApplyComboBoxResources(resources, this.comboBoxAndroidPort, "comboBoxAndroidPort", 0);
            this.comboBoxAndroidPort.SelectedIndexChanged += new System.EventHandler(this.comboBoxAndroidPort_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox36, "pictureBox36");
            this.pictureBox36.Image = Properties.Resources.ios_android;

            this.ApplyTabPageResources(resources, this.tabPage5, "tabPage5",
                this.textBoxAT870WifiIP, this.checkBoxAT870Wifi, this.comboBox6, this.comboBox5, this.label25,
                this.label24, this.checkBoxAT870, this.label23, this.comboBox4, this.pictureBox5);
            this.ApplyControlResources(resources, this.textBoxAT870WifiIP, "textBoxAT870WifiIP");
            this.textBoxAT870WifiIP.TextChanged += new System.EventHandler(this.textBoxAT870WifiIP_TextChanged);
            this.ApplyComboBoxResources(resources, this.comboBox6, "comboBox6", 27);
            this.ApplyComboBoxResources(resources, this.comboBox5, "comboBox5", 27);
            this.ApplyControlResources(resources, this.label25, "label25");
            this.ApplyControlResources(resources, this.label24, "label24");
            this.ApplyCheckBoxResources(resources, this.checkBoxAT870, "checkBoxAT870");
            this.checkBoxAT870.CheckedChanged += new System.EventHandler(this.checkBoxAT870_CheckedChanged);
            this.ApplyControlResources(resources, this.label23, "label23");
            this.ApplyComboBoxResources(resources, this.comboBox4, "comboBox4", 0);
            this.comboBox4.SelectedIndexChanged += new System.EventHandler(this.comboBox4_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox5, "pictureBox5");
            this.pictureBox5.Image = Properties.Resources.AT880;

            this.ApplyTabPageResources(resources, this.tabPage27, "tabPage27",
                this.pictureBox30, this.comboBoxBlasterPow, this.label77, this.checkBoxBlaster, this.label76, this.comboBox34);
            this.ApplyPictureBoxResources(resources, this.pictureBox30, "pictureBox30");
            this.pictureBox30.Image = Properties.Resources.RFBlaster;
            this.ApplyComboBoxResources(resources, this.comboBoxBlasterPow, "comboBoxBlasterPow", 16);
            this.comboBoxBlasterPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxBlasterPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label77, "label77");
            this.ApplyCheckBoxResources(resources, this.checkBoxBlaster, "checkBoxBlaster");
            this.checkBoxBlaster.CheckedChanged += new System.EventHandler(this.checkBoxBlaster_CheckedChanged);
            this.ApplyControlResources(resources, this.label76, "label76");
            this.ApplyComboBoxResources(resources, this.comboBox34, "comboBox34", 0);
            this.comboBox34.SelectedIndexChanged += new System.EventHandler(this.comboBox34_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage28, "tabPage28",
                this.pictureBox31, this.comboBoxAT388Pow, this.label78, this.checkBoxAT388, this.label79, this.comboBox36);
            this.ApplyPictureBoxResources(resources, this.pictureBox31, "pictureBox31");
            this.pictureBox31.Image = Properties.Resources.AT388;
            this.ApplyComboBoxResources(resources, this.comboBoxAT388Pow, "comboBoxAT388Pow", 16);
            this.comboBoxAT388Pow.SelectedIndexChanged += new System.EventHandler(this.comboBoxAT388Pow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label78, "label78");
            this.ApplyCheckBoxResources(resources, this.checkBoxAT388, "checkBoxAT388");
            this.checkBoxAT388.CheckedChanged += new System.EventHandler(this.checkBoxAT388_CheckedChanged);
            this.ApplyControlResources(resources, this.label79, "label79");
            this.ApplyComboBoxResources(resources, this.comboBox36, "comboBox36", 0);
            this.comboBox36.SelectedIndexChanged += new System.EventHandler(this.comboBox36_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage31, "tabPage31",
                this.checkBoxATD100Buzzer, this.comboBoxATD100Pow, this.label83, this.checkBoxATD100, this.label84,
                this.comboBox38, this.pictureBox34);
            this.ApplyCheckBoxResources(resources, this.checkBoxATD100Buzzer, "checkBoxATD100Buzzer");
            this.checkBoxATD100Buzzer.CheckedChanged += new System.EventHandler(this.checkBoxATD100Buzzer_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxATD100Pow, "comboBoxATD100Pow", 16);
            this.comboBoxATD100Pow.SelectedIndexChanged += new System.EventHandler(this.comboBoxATD100Pow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label83, "label83");
            this.ApplyCheckBoxResources(resources, this.checkBoxATD100, "checkBoxATD100");
            this.checkBoxATD100.CheckedChanged += new System.EventHandler(this.checkBoxATD100_CheckedChanged);
            this.ApplyControlResources(resources, this.label84, "label84");
            this.ApplyComboBoxResources(resources, this.comboBox38, "comboBox38", 0);
            this.comboBox38.SelectedIndexChanged += new System.EventHandler(this.comboBox38_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox34, "pictureBox34");
            this.pictureBox34.Image = Properties.Resources.ATD100;

            this.ApplyTabPageResources(resources, this.tabPage48, "tabPage48",
                this.pictureBox51, this.comboBoxUTRSUNPow, this.label134, this.checkBoxUTRSUN, this.label135, this.comboBoxUTRSUNPort);
            this.ApplyPictureBoxResources(resources, this.pictureBox51, "pictureBox51");
            this.pictureBox51.Image = Properties.Resources.UTR_SUN02_4CH;
            this.ApplyComboBoxResources(resources, this.comboBoxUTRSUNPow, "comboBoxUTRSUNPow", 11);
            this.comboBoxUTRSUNPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxUTRSUNPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label134, "label134");
            this.ApplyCheckBoxResources(resources, this.checkBoxUTRSUN, "checkBoxUTRSUN");
            this.checkBoxUTRSUN.CheckedChanged += new System.EventHandler(this.checkBoxUTRSUN_CheckedChanged);
            this.ApplyControlResources(resources, this.label135, "label135");
            this.ApplyComboBoxResources(resources, this.comboBoxUTRSUNPort, "comboBoxUTRSUNPort", 0);
            this.comboBoxUTRSUNPort.SelectedIndexChanged += new System.EventHandler(this.comboBoxUTRSUNPort_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage49, "tabPage49",
                this.pictureBox52, this.comboBoxUTRSHRPow, this.label136, this.checkBoxUTRSHR, this.label137, this.comboBoxUTRSHRPort);
            this.ApplyPictureBoxResources(resources, this.pictureBox52, "pictureBox52");
            this.pictureBox52.Image = Properties.Resources.UTR_SHR201;
            this.ApplyComboBoxResources(resources, this.comboBoxUTRSHRPow, "comboBoxUTRSHRPow", 11);
            this.comboBoxUTRSHRPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxUTRSHRPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label136, "label136");
            this.ApplyCheckBoxResources(resources, this.checkBoxUTRSHR, "checkBoxUTRSHR");
            this.checkBoxUTRSHR.CheckedChanged += new System.EventHandler(this.checkBoxUTRSHR_CheckedChanged);
            this.ApplyControlResources(resources, this.label137, "label137");
            this.ApplyComboBoxResources(resources, this.comboBoxUTRSHRPort, "comboBoxUTRSHRPort", 0);
            this.comboBoxUTRSHRPort.SelectedIndexChanged += new System.EventHandler(this.comboBoxUTRSHRPort_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage50, "tabPage50",
                this.pictureBox53, this.checkBoxTR3, this.label138, this.comboBoxTR3Port);
            this.ApplyPictureBoxResources(resources, this.pictureBox53, "pictureBox53");
            this.pictureBox53.Image = Properties.Resources.TR3XM;
            this.ApplyCheckBoxResources(resources, this.checkBoxTR3, "checkBoxTR3");
            this.checkBoxTR3.CheckedChanged += new System.EventHandler(this.checkBoxTR3_CheckedChanged);
            this.ApplyControlResources(resources, this.label138, "label138");
            this.ApplyComboBoxResources(resources, this.comboBoxTR3Port, "comboBoxTR3Port", 0);
            this.comboBoxTR3Port.SelectedIndexChanged += new System.EventHandler(this.comboBoxTR3Port_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage1, "tabPage1",
                this.checkBoxMR11, this.label1, this.comboBoxMR11Port, this.pictureBox1);
            this.ApplyCheckBoxResources(resources, this.checkBoxMR11, "checkBoxMR11");
            this.checkBoxMR11.CheckedChanged += new System.EventHandler(this.checkBoxMR11_CheckedChanged);
            this.ApplyControlResources(resources, this.label1, "label1");
            this.ApplyComboBoxResources(resources, this.comboBoxMR11Port, "comboBoxMR11Port", 0);
            this.comboBoxMR11Port.SelectedIndexChanged += new System.EventHandler(this.comboBoxMR11Port_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox1, "pictureBox1");
            this.pictureBox1.Image = Properties.Resources.mr11a7j;

            this.ApplyTabPageResources(resources, this.tabPage26, "tabPage26",
                this.comboBoxMurataUHFPow, this.label75, this.checkBoxMurataUHF, this.pictureBox29);
            this.ApplyComboBoxResources(resources, this.comboBoxMurataUHFPow, "comboBoxMurataUHFPow", 19);
            this.comboBoxMurataUHFPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxMurataUHFPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label75, "label75");
            this.ApplyCheckBoxResources(resources, this.checkBoxMurataUHF, "checkBoxMurataUHF");
            this.checkBoxMurataUHF.CheckedChanged += new System.EventHandler(this.checkBoxMurataUHF_CheckedChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox29, "pictureBox29");
            this.pictureBox29.Image = Properties.Resources.murata_030;

            this.ApplyTabPageResources(resources, this.tabPage32, "tabPage32",
                this.label117, this.pictureBox35, this.comboBoxMASPROPOW, this.label86, this.checkBoxMASPRO,
                this.label85, this.comboBox37);
            this.ApplyControlResources(resources, this.label117, "label117");
            this.ApplyPictureBoxResources(resources, this.pictureBox35, "pictureBox35");
            this.pictureBox35.Image = Properties.Resources.maspro;
            this.ApplyComboBoxResources(resources, this.comboBoxMASPROPOW, "comboBoxMASPROPOW", 27);
            this.comboBoxMASPROPOW.SelectedIndexChanged += new System.EventHandler(this.comboBoxMASPROPOW_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label86, "label86");
            this.ApplyCheckBoxResources(resources, this.checkBoxMASPRO, "checkBoxMASPRO");
            this.checkBoxMASPRO.CheckedChanged += new System.EventHandler(this.checkBoxMASPRO_CheckedChanged);
            this.ApplyControlResources(resources, this.label85, "label85");
            this.ApplyComboBoxResources(resources, this.comboBox37, "comboBox37", 0);
            this.comboBox37.SelectedIndexChanged += new System.EventHandler(this.comboBox37_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage43, "tabPage43",
                this.label118, this.comboBoxATM2000Pow, this.label115, this.checkBoxATM2000, this.label116,
                this.comboBoxATM2000Port, this.pictureBox46);
            this.ApplyControlResources(resources, this.label118, "label118");
            this.ApplyComboBoxResources(resources, this.comboBoxATM2000Pow, "comboBoxATM2000Pow", 21);
            this.comboBoxATM2000Pow.AutoCompleteCustomSource.AddRange(GetResourceStrings(resources, "comboBoxATM2000Pow.AutoCompleteCustomSource", 21));
            this.ApplyControlResources(resources, this.label115, "label115");
            this.ApplyCheckBoxResources(resources, this.checkBoxATM2000, "checkBoxATM2000");
            this.ApplyControlResources(resources, this.label116, "label116");
            this.ApplyComboBoxResources(resources, this.comboBoxATM2000Port, "comboBoxATM2000Port", 0);
            this.ApplyPictureBoxResources(resources, this.pictureBox46, "pictureBox46");
            this.pictureBox46.Image = Properties.Resources.psrwu_9000;

            this.ApplyTabPageResources(resources, this.tabPage20, "tabPage20",
                this.textBoxMorphicWifiIP, this.checkBoxWifiMorphic, this.comboBox23, this.comboBox24, this.label60,
                this.label61, this.checkBoxMorphic, this.label62, this.comboBox25, this.pictureBox23);
            this.ApplyControlResources(resources, this.textBoxMorphicWifiIP, "textBoxMorphicWifiIP");
            this.textBoxMorphicWifiIP.TextChanged += new System.EventHandler(this.textBoxMorphicWifiIP_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxWifiMorphic, "checkBoxWifiMorphic");
            this.checkBoxWifiMorphic.CheckedChanged += new System.EventHandler(this.checkBoxWifiMorphic_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBox23, "comboBox23", 27);
            this.ApplyComboBoxResources(resources, this.comboBox24, "comboBox24", 27);
            this.ApplyControlResources(resources, this.label60, "label60");
            this.ApplyControlResources(resources, this.label61, "label61");
            this.ApplyCheckBoxResources(resources, this.checkBoxMorphic, "checkBoxMorphic");
            this.checkBoxMorphic.CheckedChanged += new System.EventHandler(this.checkBoxMorphic_CheckedChanged);
            this.ApplyControlResources(resources, this.label62, "label62");
            this.ApplyComboBoxResources(resources, this.comboBox25, "comboBox25", 0);
            this.comboBox25.SelectedIndexChanged += new System.EventHandler(this.comboBox25_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox23, "pictureBox23");
            this.pictureBox23.Image = Properties.Resources.Morphic;

            this.ApplyTabPageResources(resources, this.tabPage29, "tabPage29",
                this.pictureBox32, this.comboBoxStixPow, this.label80, this.checkBoxStix);
            this.ApplyPictureBoxResources(resources, this.pictureBox32, "pictureBox32");
            this.pictureBox32.Image = Properties.Resources.STIX;
            this.ApplyComboBoxResources(resources, this.comboBoxStixPow, "comboBoxStixPow", 15);
            this.comboBoxStixPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxStixPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label80, "label80");
            this.ApplyCheckBoxResources(resources, this.checkBoxStix, "checkBoxStix");
            this.checkBoxStix.CheckedChanged += new System.EventHandler(this.checkBoxStix_CheckedChanged);

            this.ApplyTabPageResources(resources, this.tabPage18, "tabPage18",
                this.textBoxDENSOWifiIP, this.checkBoxWifiDENSO, this.comboBox30, this.comboBox31, this.label70,
                this.label71, this.checkBoxDENSO, this.label58, this.comboBox21, this.pictureBox21);
            this.ApplyControlResources(resources, this.textBoxDENSOWifiIP, "textBoxDENSOWifiIP");
            this.textBoxDENSOWifiIP.TextChanged += new System.EventHandler(this.textBoxDENSOWifiIP_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxWifiDENSO, "checkBoxWifiDENSO");
            this.checkBoxWifiDENSO.CheckedChanged += new System.EventHandler(this.checkBoxWifiDENSO_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBox30, "comboBox30", 27);
            this.ApplyComboBoxResources(resources, this.comboBox31, "comboBox31", 27);
            this.ApplyControlResources(resources, this.label70, "label70");
            this.ApplyControlResources(resources, this.label71, "label71");
            this.ApplyCheckBoxResources(resources, this.checkBoxDENSO, "checkBoxDENSO");
            this.checkBoxDENSO.CheckedChanged += new System.EventHandler(this.checkBoxDENSO_CheckedChanged);
            this.ApplyControlResources(resources, this.label58, "label58");
            this.ApplyComboBoxResources(resources, this.comboBox21, "comboBox21", 0);
            this.comboBox21.SelectedIndexChanged += new System.EventHandler(this.comboBox21_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox21, "pictureBox21");
            this.pictureBox21.Image = Properties.Resources.BHT1281;

            this.ApplyTabPageResources(resources, this.tabPage30, "tabPage30",
                this.checkBoxDENSO2Trigger, this.comboBoxDENSO2Pow, this.label82, this.checkBoxDENSO2, this.label81,
                this.comboBox35, this.pictureBox33);
            this.ApplyCheckBoxResources(resources, this.checkBoxDENSO2Trigger, "checkBoxDENSO2Trigger");
            this.checkBoxDENSO2Trigger.CheckedChanged += new System.EventHandler(this.checkBoxDENSO2Trigger_CheckedChanged);
            this.ApplyComboBoxResources(resources, this.comboBoxDENSO2Pow, "comboBoxDENSO2Pow", 15);
            this.comboBoxDENSO2Pow.SelectedIndexChanged += new System.EventHandler(this.comboBoxDENSO2Pow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label82, "label82");
            this.ApplyCheckBoxResources(resources, this.checkBoxDENSO2, "checkBoxDENSO2");
            this.checkBoxDENSO2.CheckedChanged += new System.EventHandler(this.checkBoxDENSO2_CheckedChanged);
            this.ApplyControlResources(resources, this.label81, "label81");
            this.ApplyComboBoxResources(resources, this.comboBox35, "comboBox35", 0);
            this.comboBox35.SelectedIndexChanged += new System.EventHandler(this.comboBox35_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox33, "pictureBox33");
            this.pictureBox33.Image = Properties.Resources.UR30;

            this.ApplyTabPageResources(resources, this.tabPage2, "tabPage2",
                this.label7, this.pictureBox2, this.label2, this.label3, this.comboBoxOmronPow, this.label6,
                this.textBoxOmronIP, this.checkBoxOMRON);
            this.ApplyControlResources(resources, this.label7, "label7");
            this.ApplyPictureBoxResources(resources, this.pictureBox2, "pictureBox2");
            this.pictureBox2.Image = Properties.Resources.v780;
            this.ApplyControlResources(resources, this.label2, "label2");
            this.ApplyControlResources(resources, this.label3, "label3");
            this.ApplyComboBoxResources(resources, this.comboBoxOmronPow, "comboBoxOmronPow", 13);
            this.comboBoxOmronPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxOmronPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label6, "label6");
            this.ApplyControlResources(resources, this.textBoxOmronIP, "textBoxOmronIP");
            this.textBoxOmronIP.TextChanged += new System.EventHandler(this.textBoxOmronIP_TextChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxOMRON, "checkBoxOMRON");
            this.checkBoxOMRON.CheckedChanged += new System.EventHandler(this.checkBoxOMRON_CheckedChanged);

            this.ApplyTabPageResources(resources, this.tabPage46, "tabPage46",
                this.buttona312Search, this.label126, this.label127, this.pictureBox49, this.comboBoxa312Pow,
                this.label128, this.textBoxa312IP, this.label129, this.checkBoxa312);
            this.ApplyControlResources(resources, this.buttona312Search, "buttona312Search");
            this.buttona312Search.UseVisualStyleBackColor = true;
            this.buttona312Search.Click += new System.EventHandler(this.buttona312Search_Click);
            this.ApplyControlResources(resources, this.label126, "label126");
            this.ApplyControlResources(resources, this.label127, "label127");
            this.ApplyPictureBoxResources(resources, this.pictureBox49, "pictureBox49");
            this.pictureBox49.Image = Properties.Resources.a312;
            this.ApplyComboBoxResources(resources, this.comboBoxa312Pow, "comboBoxa312Pow", 31);
            this.comboBoxa312Pow.SelectedIndexChanged += new System.EventHandler(this.comboBoxa312Pow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label128, "label128");
            this.ApplyControlResources(resources, this.textBoxa312IP, "textBoxa312IP");
            this.textBoxa312IP.TextChanged += new System.EventHandler(this.textBoxa312IP_TextChanged);
            this.ApplyControlResources(resources, this.label129, "label129");
            this.ApplyCheckBoxResources(resources, this.checkBoxa312, "checkBoxa312");
            this.checkBoxa312.CheckedChanged += new System.EventHandler(this.checkBoxa312_CheckedChanged);

            this.ApplyTabPageResources(resources, this.tabPage40, "tabPage40",
                this.pictureBox43, this.comboBoxNR800Pow, this.label16, this.checkBoxNR800, this.label17, this.comboBoxNR800Port);
            this.ApplyPictureBoxResources(resources, this.pictureBox43, "pictureBox43");
            this.pictureBox43.Image = Properties.Resources.NR800;
            this.ApplyComboBoxResources(resources, this.comboBoxNR800Pow, "comboBoxNR800Pow", 15);
            this.comboBoxNR800Pow.SelectedIndexChanged += new System.EventHandler(this.comboBoxNR800Pow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label16, "label16");
            this.ApplyCheckBoxResources(resources, this.checkBoxNR800, "checkBoxNR800");
            this.checkBoxNR800.CheckedChanged += new System.EventHandler(this.checkBoxNR800_CheckedChanged);
            this.ApplyControlResources(resources, this.label17, "label17");
            this.ApplyComboBoxResources(resources, this.comboBoxNR800Port, "comboBoxNR800Port", 0);
            this.comboBoxNR800Port.SelectedIndexChanged += new System.EventHandler(this.comboBoxNR800Port_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage7, "tabPage7",
                this.pictureBox7, this.comboBox9, this.label28, this.checkBoxKDC200, this.label29, this.comboBox10);
            this.ApplyPictureBoxResources(resources, this.pictureBox7, "pictureBox7");
            this.pictureBox7.Image = Properties.Resources.KDC200;
            this.ApplyComboBoxResources(resources, this.comboBox9, "comboBox9", 27);
            this.ApplyControlResources(resources, this.label28, "label28");
            this.ApplyCheckBoxResources(resources, this.checkBoxKDC200, "checkBoxKDC200");
            this.checkBoxKDC200.CheckedChanged += new System.EventHandler(this.checkBoxKDC200_CheckedChanged);
            this.ApplyControlResources(resources, this.label29, "label29");
            this.ApplyComboBoxResources(resources, this.comboBox10, "comboBox10", 0);
            this.comboBox10.SelectedIndexChanged += new System.EventHandler(this.comboBox10_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage11, "tabPage11",
                this.pictureBox13, this.checkBoxMRFID, this.label36, this.comboBox14);
            this.ApplyPictureBoxResources(resources, this.pictureBox13, "pictureBox13");
            this.pictureBox13.Image = Properties.Resources.nec;
            this.ApplyCheckBoxResources(resources, this.checkBoxMRFID, "checkBoxMRFID");
            this.checkBoxMRFID.CheckedChanged += new System.EventHandler(this.checkBoxMRFID_CheckedChanged);
            this.ApplyControlResources(resources, this.label36, "label36");
            this.ApplyComboBoxResources(resources, this.comboBox14, "comboBox14", 0);
            this.comboBox14.SelectedIndexChanged += new System.EventHandler(this.comboBox14_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage8, "tabPage8",
                this.checkBoxNDEFLock, this.label57, this.comboBoxACRNDEF, this.textBoxHashACS, this.label30,
                this.checkBoxHashACS, this.checkBoxACS, this.pictureBox10);
            this.ApplyControlResources(resources, this.label57, "label57");
            this.ApplyComboBoxResources(resources, this.comboBoxACRNDEF, "comboBoxACRNDEF", 27);
            this.ApplyControlResources(resources, this.label30, "label30");
            this.ApplyCheckBoxResources(resources, this.checkBoxACS, "checkBoxACS");
            this.checkBoxACS.CheckedChanged += new System.EventHandler(this.checkBoxACS_CheckedChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox10, "pictureBox10");
            this.pictureBox10.Image = Properties.Resources.CIR315A_02;

            this.ApplyTabPageResources(resources, this.tabPage21, "tabPage21",
                this.checkBoxTOKINNDEFLock, this.label63, this.comboBoxTOKINNDEF, this.checkBoxTOKIN, this.pictureBox24);
            this.ApplyControlResources(resources, this.label63, "label63");
            this.ApplyComboBoxResources(resources, this.comboBoxTOKINNDEF, "comboBoxTOKINNDEF", 27);
            this.ApplyCheckBoxResources(resources, this.checkBoxTOKIN, "checkBoxTOKIN");
            this.checkBoxTOKIN.CheckedChanged += new System.EventHandler(this.checkBoxTOKIN_CheckedChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox24, "pictureBox24");
            this.pictureBox24.Image = Properties.Resources.ICT_3153;

            this.ApplyTabPageResources(resources, this.tabPage3, "tabPage3",
                this.pictureBox9, this.textBoxHash, this.label18, this.checkBoxHash, this.checkBoxFeliCa);
            this.ApplyPictureBoxResources(resources, this.pictureBox9, "pictureBox9");
            this.pictureBox9.Image = Properties.Resources.RC_S380;
            this.ApplyControlResources(resources, this.label18, "label18");
            this.ApplyCheckBoxResources(resources, this.checkBoxFeliCa, "checkBoxFeliCa");
            this.checkBoxFeliCa.CheckedChanged += new System.EventHandler(this.checkBoxFeliCa_CheckedChanged);

            this.ApplyTabPageResources(resources, this.tabPage10, "tabPage10",
                this.pictureBox11, this.checkBoxASI4300, this.label35, this.comboBox13);
            this.ApplyPictureBoxResources(resources, this.pictureBox11, "pictureBox11");
            this.pictureBox11.Image = Properties.Resources.ASI4300;
            this.ApplyCheckBoxResources(resources, this.checkBoxASI4300, "checkBoxASI4300");
            this.checkBoxASI4300.CheckedChanged += new System.EventHandler(this.checkBoxASI4300_CheckedChanged);
            this.ApplyControlResources(resources, this.label35, "label35");
            this.ApplyComboBoxResources(resources, this.comboBox13, "comboBox13", 0);
            this.comboBox13.SelectedIndexChanged += new System.EventHandler(this.comboBox13_SelectedIndexChanged);

            this.ApplyTabPageResources(resources, this.tabPage24, "tabPage24",
                this.checkBoxBALTECH2, this.label73, this.checkBoxBALTECH1, this.checkBoxBALTECH, this.label72,
                this.comboBox32, this.pictureBox27);
            this.ApplyCheckBoxResources(resources, this.checkBoxBALTECH2, "checkBoxBALTECH2");
            this.checkBoxBALTECH2.CheckedChanged += new System.EventHandler(this.checkBoxBALTECH2_CheckedChanged);
            this.ApplyControlResources(resources, this.label73, "label73");
            this.ApplyCheckBoxResources(resources, this.checkBoxBALTECH1, "checkBoxBALTECH1");
            this.checkBoxBALTECH1.CheckedChanged += new System.EventHandler(this.checkBoxBALTECH1_CheckedChanged);
            this.ApplyCheckBoxResources(resources, this.checkBoxBALTECH, "checkBoxBALTECH");
            this.ApplyControlResources(resources, this.label72, "label72");
            this.ApplyComboBoxResources(resources, this.comboBox32, "comboBox32", 0);
            this.comboBox32.SelectedIndexChanged += new System.EventHandler(this.comboBox32_SelectedIndexChanged);
            this.ApplyPictureBoxResources(resources, this.pictureBox27, "pictureBox27");
            this.pictureBox27.Image = Properties.Resources.Baltech;

            this.ApplyTabPageResources(resources, this.tabPage9, "tabPage9",
                this.pictureBox12, this.checkBoxImpinjFreq4, this.checkBoxImpinjFreq3, this.label114,
                this.checkBoxImpinjFreq2, this.checkBoxImpinjFreq1, this.textBoxImpinjTagPopulation, this.label113,
                this.comboBoxImpinjSession, this.label112, this.comboBoxImpinjSearchMode, this.label69,
                this.comboBoxImpinjReaderMode, this.label68, this.label52, this.label53, this.comboBoxImpinjPow,
                this.label34, this.textBoxImpinjIP, this.label33, this.checkBoxImpinj);
            this.ApplyPictureBoxResources(resources, this.pictureBox12, "pictureBox12");
            this.pictureBox12.Image = Properties.Resources.SPEEDWAY_REVOLUTION;
            this.pictureBox12.Click += new System.EventHandler(this.pictureBox12_Click);
            this.ApplyCheckBoxResources(resources, this.checkBoxImpinjFreq4, "checkBoxImpinjFreq4");
            this.checkBoxImpinjFreq4.Checked = true;
            this.checkBoxImpinjFreq4.CheckState = CheckState.Checked;
            this.ApplyCheckBoxResources(resources, this.checkBoxImpinjFreq3, "checkBoxImpinjFreq3");
            this.checkBoxImpinjFreq3.Checked = true;
            this.checkBoxImpinjFreq3.CheckState = CheckState.Checked;
            this.ApplyControlResources(resources, this.label114, "label114");
            this.ApplyCheckBoxResources(resources, this.checkBoxImpinjFreq2, "checkBoxImpinjFreq2");
            this.checkBoxImpinjFreq2.Checked = true;
            this.checkBoxImpinjFreq2.CheckState = CheckState.Checked;
            this.ApplyCheckBoxResources(resources, this.checkBoxImpinjFreq1, "checkBoxImpinjFreq1");
            this.checkBoxImpinjFreq1.Checked = true;
            this.checkBoxImpinjFreq1.CheckState = CheckState.Checked;
            this.ApplyControlResources(resources, this.textBoxImpinjTagPopulation, "textBoxImpinjTagPopulation");
            this.ApplyControlResources(resources, this.label113, "label113");
            this.ApplyComboBoxResources(resources, this.comboBoxImpinjSession, "comboBoxImpinjSession", 4);
            this.ApplyControlResources(resources, this.label112, "label112");
            this.ApplyComboBoxResources(resources, this.comboBoxImpinjSearchMode, "comboBoxImpinjSearchMode", 4);
            this.comboBoxImpinjSearchMode.SelectedIndexChanged += new System.EventHandler(this.comboBoxImpinjSearchMode_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label69, "label69");
            this.ApplyComboBoxResources(resources, this.comboBoxImpinjReaderMode, "comboBoxImpinjReaderMode", 7);
            this.comboBoxImpinjReaderMode.SelectedIndexChanged += new System.EventHandler(this.comboBoxImpinjReaderMode_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label68, "label68");
            this.ApplyControlResources(resources, this.label52, "label52");
            this.ApplyControlResources(resources, this.label53, "label53");
            this.ApplyComboBoxResources(resources, this.comboBoxImpinjPow, "comboBoxImpinjPow", 61);
            this.comboBoxImpinjPow.SelectedIndexChanged += new System.EventHandler(this.comboBoxImpinjPow_SelectedIndexChanged);
            this.ApplyControlResources(resources, this.label34, "label34");
            this.ApplyControlResources(resources, this.textBoxImpinjIP, "textBoxImpinjIP");
            this.textBoxImpinjIP.TextChanged += new System.EventHandler(this.textBoxImpinjIP_TextChanged);
            this.ApplyControlResources(resources, this.label33, "label33");
            this.ApplyCheckBoxResources(resources, this.checkBoxImpinj, "checkBoxImpinj");
            this.checkBoxImpinj.CheckedChanged += new System.EventHandler(this.checkBoxImpinj_CheckedChanged);

            // Printer tabs
            this.ApplyTabPageResources(resources, this.tabPage39, "tabPage39",
                this.label109, this.comboBoxZebraReadEPC, this.checkBoxZebraEncode, this.label108, this.checkBoxZebraASCII,
                this.comboBoxZebraEncode, this.textBoxZPL, this.label106, this.comboBoxZebraPrinter, this.label105,
                this.checkBoxZebraPrinter, this.pictureBox42);
            this.ApplyControlResources(resources, this.label109, "label109");
            this.ApplyComboBoxResources(resources, this.comboBoxZebraReadEPC, "comboBoxZebraReadEPC", 27);
            this.ApplyCheckBoxResources(resources, this.checkBoxZebraEncode, "checkBoxZebraEncode");
            this.ApplyControlResources(resources, this.label108, "label108");
            this.ApplyCheckBoxResources(resources, this.checkBoxZebraASCII, "checkBoxZebraASCII");
            this.ApplyComboBoxResources(resources, this.comboBoxZebraEncode, "comboBoxZebraEncode", 27);
            this.ApplyControlResources(resources, this.textBoxZPL, "textBoxZPL");
            this.ApplyControlResources(resources, this.label106, "label106");
            this.ApplyComboBoxResources(resources, this.comboBoxZebraPrinter, "comboBoxZebraPrinter", 0);
            this.ApplyControlResources(resources, this.label105, "label105");
            this.ApplyCheckBoxResources(resources, this.checkBoxZebraPrinter, "checkBoxZebraPrinter");
            this.ApplyPictureBoxResources(resources, this.pictureBox42, "pictureBox42");
            this.pictureBox42.BackgroundImage = Properties.Resources.ZD500R;

            this.ApplyTabPageResources(resources, this.tabPage42, "tabPage42",
                this.label125, this.comboBoxTELRIVIACryptoKey, this.comboBoxTELRIVIARead, this.textBoxSATOIPAddress, this.label110,
                this.label111, this.comboBoxSATONDEF, this.label38, this.comboBoxTELRIVIAReadEPC, this.checkBoxTELRIVIAEncode,
                this.label39, this.checkBoxSATOASCII, this.comboBoxTELRIVIAEncode, this.textBoxSBPL, this.label107,
                this.checkBoxTELRIVIAPrinter, this.pictureBox45);
            this.ApplyControlResources(resources, this.label125, "label125");
            this.ApplyComboBoxResources(resources, this.comboBoxTELRIVIACryptoKey, "comboBoxTELRIVIACryptoKey", 27);
            this.ApplyComboBoxResources(resources, this.comboBoxTELRIVIARead, "comboBoxTELRIVIARead", 3);
            this.ApplyControlResources(resources, this.textBoxSATOIPAddress, "textBoxSATOIPAddress");
            this.ApplyControlResources(resources, this.label110, "label110");
            this.ApplyControlResources(resources, this.label111, "label111");
            this.ApplyComboBoxResources(resources, this.comboBoxSATONDEF, "comboBoxSATONDEF", 27);
            this.ApplyControlResources(resources, this.label38, "label38");
            this.ApplyComboBoxResources(resources, this.comboBoxTELRIVIAReadEPC, "comboBoxTELRIVIAReadEPC", 27);
            this.ApplyCheckBoxResources(resources, this.checkBoxTELRIVIAEncode, "checkBoxTELRIVIAEncode");
            this.ApplyControlResources(resources, this.label39, "label39");
            this.ApplyCheckBoxResources(resources, this.checkBoxSATOASCII, "checkBoxSATOASCII");
            this.ApplyComboBoxResources(resources, this.comboBoxTELRIVIAEncode, "comboBoxTELRIVIAEncode", 27);
            this.ApplyControlResources(resources, this.textBoxSBPL, "textBoxSBPL");
            this.ApplyControlResources(resources, this.label107, "label107");
            this.ApplyCheckBoxResources(resources, this.checkBoxTELRIVIAPrinter, "checkBoxTELRIVIAPrinter");
            this.ApplyPictureBoxResources(resources, this.pictureBox45, "pictureBox45");
            this.pictureBox45.BackgroundImage = Properties.Resources.CT4_LX;

            this.ApplyTabPageResources(resources, this.tabPage47, "tabPage47",
                this.label131, this.comboBoxBrotherReadEPC, this.checkBoxBrotherEncode, this.label132, this.checkBoxBrotherASCII,
                this.comboBoxBrotherEncode, this.textBoxFBPL, this.label133, this.pictureBox50, this.textBoxBrotherIPAddress,
                this.label130, this.checkBoxBrotherPrinter);
            this.ApplyControlResources(resources, this.label131, "label131");
            this.ApplyComboBoxResources(resources, this.comboBoxBrotherReadEPC, "comboBoxBrotherReadEPC", 27);
            this.ApplyCheckBoxResources(resources, this.checkBoxBrotherEncode, "checkBoxBrotherEncode");
            this.ApplyControlResources(resources, this.label132, "label132");
            this.ApplyCheckBoxResources(resources, this.checkBoxBrotherASCII, "checkBoxBrotherASCII");
            this.ApplyComboBoxResources(resources, this.comboBoxBrotherEncode, "comboBoxBrotherEncode", 27);
            this.ApplyControlResources(resources, this.textBoxFBPL, "textBoxFBPL");
            this.ApplyControlResources(resources, this.label133, "label133");
            this.ApplyPictureBoxResources(resources, this.pictureBox50, "pictureBox50");
            this.pictureBox50.BackgroundImage = Properties.Resources.td_4750tnwbr;
            this.ApplyControlResources(resources, this.textBoxBrotherIPAddress, "textBoxBrotherIPAddress");
            this.ApplyControlResources(resources, this.label130, "label130");
            this.ApplyCheckBoxResources(resources, this.checkBoxBrotherPrinter, "checkBoxBrotherPrinter");

            this.ApplyTabPageResources(resources, this.tabPage4, "tabPage4",
                this.pictureBox3, this.label8, this.comboBoxD81RReadEPC, this.checkBoxD81REncode, this.label9,
                this.checkBoxD81RASCII, this.comboBoxD81REncode, this.textBoxD81RZPL, this.label13,
                this.comboBoxD81RPrinter, this.label14, this.checkBoxD81RPrinter);
            this.ApplyPictureBoxResources(resources, this.pictureBox3, "pictureBox3");
            this.pictureBox3.BackgroundImage = Properties.Resources.d81r;
            this.ApplyControlResources(resources, this.label8, "label8");
            this.ApplyComboBoxResources(resources, this.comboBoxD81RReadEPC, "comboBoxD81RReadEPC", 27);
            this.ApplyCheckBoxResources(resources, this.checkBoxD81REncode, "checkBoxD81REncode");
            this.ApplyControlResources(resources, this.label9, "label9");
            this.ApplyCheckBoxResources(resources, this.checkBoxD81RASCII, "checkBoxD81RASCII");
            this.ApplyComboBoxResources(resources, this.comboBoxD81REncode, "comboBoxD81REncode", 27);
            this.ApplyControlResources(resources, this.textBoxD81RZPL, "textBoxD81RZPL");
            this.ApplyControlResources(resources, this.label13, "label13");
            this.ApplyComboBoxResources(resources, this.comboBoxD81RPrinter, "comboBoxD81RPrinter", 0);
            this.ApplyControlResources(resources, this.label14, "label14");
            this.ApplyCheckBoxResources(resources, this.checkBoxD81RPrinter, "checkBoxD81RPrinter");

            // Macro and option groups
            this.ApplyGroupBoxResources(resources, this.groupBox1, "groupBox1",
                this.checkBoxDupIgnore, this.label10, this.comboBoxMacro1, this.checkBoxMacro1, this.checkBoxWidth,
                this.checkBox1, this.checkBox2);
            this.ApplyControlResources(resources, this.label10, "label10");
            this.ApplyComboBoxResources(resources, this.comboBoxMacro1, "comboBoxMacro1", 0);

            this.ApplyGroupBoxResources(resources, this.groupBox2, "groupBox2",
                this.label20, this.comboBoxMacro4, this.checkBoxMacro4, this.label11, this.comboBoxMacro2,
                this.checkBoxMacro2, this.checkBox4);
            this.ApplyControlResources(resources, this.label20, "label20");
            this.ApplyComboBoxResources(resources, this.comboBoxMacro4, "comboBoxMacro4", 0);
            this.ApplyControlResources(resources, this.label11, "label11");
            this.ApplyComboBoxResources(resources, this.comboBoxMacro2, "comboBoxMacro2", 0);

            this.ApplyGroupBoxResources(resources, this.groupBox3, "groupBox3",
                this.label21, this.comboBoxMacro5, this.checkBoxMacro5, this.label12, this.comboBoxMacro3,
                this.checkBoxMacro3, this.checkBoxChangeBC, this.radioButtonTime2, this.radioButtonTime1,
                this.checkBoxTime, this.button3, this.label4, this.label5);
            this.ApplyControlResources(resources, this.label21, "label21");
            this.ApplyComboBoxResources(resources, this.comboBoxMacro5, "comboBoxMacro5", 0);
            this.ApplyControlResources(resources, this.label12, "label12");
            this.ApplyComboBoxResources(resources, this.comboBoxMacro3, "comboBoxMacro3", 0);
            this.ApplyControlResources(resources, this.radioButtonTime2, "radioButtonTime2");
            this.radioButtonTime2.Checked = true;
            this.radioButtonTime2.TabStop = true;
            this.radioButtonTime2.UseVisualStyleBackColor = true;
            this.ApplyControlResources(resources, this.radioButtonTime1, "radioButtonTime1");
            this.radioButtonTime1.UseVisualStyleBackColor = true;

            this.ApplyGroupBoxResources(resources, this.groupBox4, "groupBox4", this.comboBoxStartUp);
            this.ApplyCheckBoxResources(resources, this.checkBoxSound, "checkBoxSound");

            // Form
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.AddRange(new Control[]
            {
                this.checkBoxSound, this.groupBox5, this.groupBox4, this.groupBox3, this.groupBox2,
                this.groupBox1, this.tabControl1, this.button2, this.button1
            });
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SettingForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.toolTip1.SetToolTip(this, resources.GetString("$this.ToolTip"));
            this.FormClosing += new FormClosingEventHandler(this.SettingForm_FormClosing);

            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.tabControl1.ResumeLayout(false);
            this.tabPage15.ResumeLayout(false);
            this.tabPage15.PerformLayout();
            ((ISupportInitialize)this.pictureBox17).EndInit();
            ((ISupportInitialize)this.pictureBox18).EndInit();
            this.tabPage37.ResumeLayout(false);
            this.tabPage37.PerformLayout();
            ((ISupportInitialize)this.pictureBox36).EndInit();
            this.tabPage5.ResumeLayout(false);
            this.tabPage5.PerformLayout();
            ((ISupportInitialize)this.pictureBox5).EndInit();
            this.tabPage27.ResumeLayout(false);
            this.tabPage27.PerformLayout();
            ((ISupportInitialize)this.pictureBox30).EndInit();
            this.tabPage28.ResumeLayout(false);
            this.tabPage28.PerformLayout();
            ((ISupportInitialize)this.pictureBox31).EndInit();
            this.tabPage31.ResumeLayout(false);
            this.tabPage31.PerformLayout();
            ((ISupportInitialize)this.pictureBox34).EndInit();
            this.tabPage48.ResumeLayout(false);
            this.tabPage48.PerformLayout();
            ((ISupportInitialize)this.pictureBox51).EndInit();
            this.tabPage49.ResumeLayout(false);
            this.tabPage49.PerformLayout();
            ((ISupportInitialize)this.pictureBox52).EndInit();
            this.tabPage50.ResumeLayout(false);
            this.tabPage50.PerformLayout();
            ((ISupportInitialize)this.pictureBox53).EndInit();
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            ((ISupportInitialize)this.pictureBox1).EndInit();
            this.tabPage26.ResumeLayout(false);
            this.tabPage26.PerformLayout();
            ((ISupportInitialize)this.pictureBox29).EndInit();
            this.tabPage32.ResumeLayout(false);
            this.tabPage32.PerformLayout();
            ((ISupportInitialize)this.pictureBox35).EndInit();
            this.tabPage43.ResumeLayout(false);
            this.tabPage43.PerformLayout();
            ((ISupportInitialize)this.pictureBox46).EndInit();
            this.tabPage20.ResumeLayout(false);
            this.tabPage20.PerformLayout();
            ((ISupportInitialize)this.pictureBox23).EndInit();
            this.tabPage29.ResumeLayout(false);
            this.tabPage29.PerformLayout();
            ((ISupportInitialize)this.pictureBox32).EndInit();
            this.tabPage18.ResumeLayout(false);
            this.tabPage18.PerformLayout();
            ((ISupportInitialize)this.pictureBox21).EndInit();
            this.tabPage30.ResumeLayout(false);
            this.tabPage30.PerformLayout();
            ((ISupportInitialize)this.pictureBox33).EndInit();
            this.tabPage2.ResumeLayout(false);
            this.tabPage2.PerformLayout();
            ((ISupportInitialize)this.pictureBox2).EndInit();
            this.tabPage46.ResumeLayout(false);
            this.tabPage46.PerformLayout();
            ((ISupportInitialize)this.pictureBox49).EndInit();
            this.tabPage40.ResumeLayout(false);
            this.tabPage40.PerformLayout();
            ((ISupportInitialize)this.pictureBox43).EndInit();
            this.tabPage7.ResumeLayout(false);
            this.tabPage7.PerformLayout();
            ((ISupportInitialize)this.pictureBox7).EndInit();
            this.tabPage11.ResumeLayout(false);
            this.tabPage11.PerformLayout();
            ((ISupportInitialize)this.pictureBox13).EndInit();
            this.tabPage8.ResumeLayout(false);
            this.tabPage8.PerformLayout();
            ((ISupportInitialize)this.pictureBox10).EndInit();
            this.tabPage21.ResumeLayout(false);
            this.tabPage21.PerformLayout();
            ((ISupportInitialize)this.pictureBox24).EndInit();
            this.tabPage3.ResumeLayout(false);
            this.tabPage3.PerformLayout();
            ((ISupportInitialize)this.pictureBox9).EndInit();
            this.tabPage10.ResumeLayout(false);
            this.tabPage10.PerformLayout();
            ((ISupportInitialize)this.pictureBox11).EndInit();
            this.tabPage24.ResumeLayout(false);
            this.tabPage24.PerformLayout();
            ((ISupportInitialize)this.pictureBox27).EndInit();
            this.tabPage9.ResumeLayout(false);
            this.tabPage9.PerformLayout();
            ((ISupportInitialize)this.pictureBox12).EndInit();
            this.tabPage39.ResumeLayout(false);
            this.tabPage39.PerformLayout();
            ((ISupportInitialize)this.pictureBox42).EndInit();
            this.tabPage42.ResumeLayout(false);
            this.tabPage42.PerformLayout();
            ((ISupportInitialize)this.pictureBox45).EndInit();
            this.tabPage47.ResumeLayout(false);
            this.tabPage47.PerformLayout();
            ((ISupportInitialize)this.pictureBox50).EndInit();
            this.tabPage4.ResumeLayout(false);
            this.tabPage4.PerformLayout();
            ((ISupportInitialize)this.pictureBox3).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        // Applies localized layout, name and tooltip of a control
        private void ApplyControlResources(ComponentResourceManager resources, Control control, string name)
        {
            resources.ApplyResources(control, name);
            // The resource key doubles as the control's Name.
            control.Name = name;
            this.toolTip1.SetToolTip(control, resources.GetString(name + ".ToolTip"));
        }

        private void ApplyCheckBoxResources(ComponentResourceManager resources, CheckBox checkBox, string name)
        {
            this.ApplyControlResources(resources, checkBox, name);
            checkBox.UseVisualStyleBackColor = true;
        }

        private void ApplyComboBoxResources(ComponentResourceManager resources, ComboBox comboBox, string name, int itemCount)
        {
            this.ApplyControlResources(resources, comboBox, name);
            comboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            comboBox.FormattingEnabled = true;
            // A count of 0 adds no items, so boxes such as the port and custom-button lists start
            // empty here.
            if (itemCount > 0)
            {
                comboBox.Items.AddRange(GetResourceStrings(resources, name + ".Items", itemCount));
            }
        }

        private void ApplyPictureBoxResources(ComponentResourceManager resources, PictureBox pictureBox, string name)
        {
            this.ApplyControlResources(resources, pictureBox, name);
            pictureBox.TabStop = false;
        }

        private void ApplyTabPageResources(ComponentResourceManager resources, TabPage tabPage, string name, params Control[] controls)
        {
            this.ApplyControlResources(resources, tabPage, name);
            // Controls join the page in the order passed, which also sets their order within its
            // Controls collection.
            tabPage.Controls.AddRange(controls);
            tabPage.UseVisualStyleBackColor = true;
        }

        private void ApplyGroupBoxResources(ComponentResourceManager resources, GroupBox groupBox, string name, params Control[] controls)
        {
            this.ApplyControlResources(resources, groupBox, name);
            groupBox.Controls.AddRange(controls);
            groupBox.TabStop = false;
        }

        // Reads the resource strings "key", "key1", "key2", ...
        private static string[] GetResourceStrings(ComponentResourceManager resources, string key, int count)
        {
            string[] values = new string[count];
            for (int i = 0; i < count; i++)
            {
                // The first key has no suffix; for "comboBoxStartUp.Items" with count 3 this reads
                // ".Items", ".Items1" and ".Items2".
                values[i] = resources.GetString(i == 0 ? key : key + i);
            }
            return values;
        }
    }
}
