/*
 * Handles the change events of the settings form's device controls, plus a few clicks. Almost
 * every handler ignores its sender and arguments and copies _afterSetting into
 * ChangeConnectSetting. So any edit to a checkbox, combo box or IP text box takes the same path,
 * whichever control fired and whatever value it now holds. The a312 search button fills the a312
 * IP box from a modal dialog, and that in turn runs the box's own change handler. An Alt-click on
 * a picture box passes its parent's text to priorityUp, a click on pictureBox12 toggles its
 * layout, and Dispose releases the designer's components before the base form.
 */
using System;
using System.IO.Ports;
using System.Drawing;
using System.Windows.Forms;

using System.Net;

namespace SynoLin
{
    public partial class SettingForm : Form
    {
        /// <summary>
        /// Handler for comboBox16. Like every handler of this shape, it neither reads nor stores
        /// the new selection, which stays only in the control itself.
        /// </summary>
        private void comboBox16_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedIndexChanged also fires when the index is set from code, not only when the
            // user picks an item. Filling or resetting this combo box from code therefore runs
            // this assignment as well.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Alienを使うかどうか
        /// </summary>
        private void checkBoxAlien_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged fires both when the box is ticked and when it is cleared. Turning
            // Alien off therefore takes exactly the same path as turning it on, and the new state
            // is not examined here.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AlienのIPを変更する
        /// </summary>
        private void textBoxAlienIP_TextChanged(object sender, EventArgs e)
        {
            // TextChanged fires on every edit of the text. Typing a 13-character address one key
            // at a time runs this assignment 13 times, once for each partial value. Nothing here
            // checks that the text is a valid or non-empty address.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Alienの出力を変更する
        /// </summary>
        private void comboBoxAlienPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            // No range or index check is made on the power selection. A SelectedIndex of -1, after
            // the selection is cleared, also reaches this line.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DOTRを使うかどうか
        /// </summary>
        private void checkBoxDOTR_CheckedChanged(object sender, EventArgs e)
        {
            // The DOTR controls below follow the same pattern as Alien's: a use checkbox plus
            // selection controls, each routed to the one assignment. This holds even where the
            // combo box, like comboBox18, has only a numbered name.
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox18_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DOTRの出力を変更する
        /// </summary>
        private void comboBoxDOTRPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// IU9061を使うかどうか
        /// </summary>
        private void checkBoxIU9061_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox20_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DENSOを使うかどうか
        /// </summary>
        private void checkBoxDENSO_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox21_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Welcatを使うかどうか
        /// </summary>
        private void checkBoxWelcat_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox22_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Morphicを使うかどうか
        /// </summary>
        private void checkBoxMorphic_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox25_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// TOKINを使うかどうか
        /// </summary>
        private void checkBoxTOKIN_CheckedChanged(object sender, EventArgs e)
        {
            // Ticking or clearing TOKIN is handled the same way as the other use checkboxes. No
            // port or power value is read here.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Koatsuを使うかどうか
        /// </summary>
        private void checkBoxKoatsu_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox29_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// CASIOを使うかどうか
        /// </summary>
        private void checkBoxCASIO_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox28_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Impinj readerモードを変更する
        /// </summary>
        private void comboBoxImpinjReaderMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The reader mode and the search mode are separate combo boxes with separate handlers,
            // but both end in this same assignment. Changing either one, or both, gives the same
            // result here.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Impinj searchモードを変更する
        /// </summary>
        private void comboBoxImpinjSearchMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox32_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// BALTECH1を使うかどうか
        /// </summary>
        private void checkBoxBALTECH1_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// BALTECH2を使うかどうか
        /// </summary>
        private void checkBoxBALTECH2_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Atid2を使うかどうか
        /// </summary>
        private void checkBoxAtid2_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox33_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        // Murata
        /// <summary>
        /// Murataを使うかどうか
        /// </summary>
        private void checkBoxMurataUHF_CheckedChanged(object sender, EventArgs e)
        {
            // The Murata handlers ignore which of the two controls changed, the use checkbox or
            // the power combo box. Both perform this identical assignment.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Murataの出力を変更する
        /// </summary>
        private void comboBoxMurataUHFPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        // ブラスター
        /// <summary>
        /// ブラスターを使うかどうか
        /// </summary>
        private void checkBoxBlaster_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox34_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ブラスターの出力を変更する
        /// </summary>
        private void comboBoxBlasterPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AT388を使うかどうか
        /// </summary>
        private void checkBoxAT388_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox36_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AT388の出力を変更する
        /// </summary>
        private void comboBoxAT388Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Stixを使うかどうか
        /// </summary>
        private void checkBoxStix_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Stixの出力を変更する
        /// </summary>
        private void comboBoxStixPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DENSO2を使うかどうか
        /// </summary>
        private void checkBoxDENSO2_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox35_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DENSO2の出力を変更する
        /// </summary>
        private void comboBoxDENSO2Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// DENSO2のトリガー有効化が変更された
        /// </summary>
        private void checkBoxDENSO2Trigger_CheckedChanged(object sender, EventArgs e)
        {
            // The DENSO2 trigger option is not a use checkbox, yet it is treated no differently. A
            // change to a sub-option runs the same assignment as switching the device itself on or
            // off.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AT870_Wifiを使うかどうか
        /// </summary>
        private void checkBoxAT870Wifi_CheckedChanged(object sender, EventArgs e)
        {
            // Each Wi-Fi device has its own use checkbox and its own IP text box. The handlers for
            // the two are independent, and neither enables, disables nor clears the other here.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// WifiIU9061を使うかどうか
        /// </summary>
        private void checkBoxWifiIU9061_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_Morphicを使うかどうか
        /// </summary>
        private void checkBoxWifiMorphic_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_DENSOを使うかどうか
        /// </summary>
        private void checkBoxWifiDENSO_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_CASIOを使うかどうか
        /// </summary>
        private void checkBoxWifiCASIO_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AT870_WifiのIPを変更する
        /// </summary>
        private void textBoxAT870WifiIP_TextChanged(object sender, EventArgs e)
        {
            // Like the other IP boxes, this runs on each edit, including intermediate text such as
            // a half-typed address. The text is not parsed here.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_MorphicのIPを変更する
        /// </summary>
        private void textBoxMorphicWifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_DENSOのIPを変更する
        /// </summary>
        private void textBoxDENSOWifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Wifi_CASIOのIPを変更する
        /// </summary>
        private void textBoxCASIOWifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATD100を使うかどうか
        /// </summary>
        private void checkBoxATD100_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox38_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATD100の出力を変更する
        /// </summary>
        private void comboBoxATD100Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        /// <summary>
        /// ATD100のブザー有りかどうか
        /// </summary>
        private void checkBoxATD100Buzzer_CheckedChanged(object sender, EventArgs e)
        {
            // The ATD100 buzzer checkbox is a device option rather than a use toggle. It still
            // sets the same value as the ATD100 use checkbox and power combo box.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MASPROを使うかどうか
        /// </summary>
        private void checkBoxMASPRO_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void comboBox37_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MASPROの出力を変更する
        /// </summary>
        private void comboBoxMASPROPOW_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        // Android
        /// <summary>
        /// Androidを使うかどうか
        /// </summary>
        private void checkBoxAndroid_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AndroidのCOMPortを変更する
        /// </summary>
        private void comboBoxAndroidPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            // A port combo box is also raised by code that changes its selection, for example when
            // its item list is refilled with a different selection. The handler cannot tell user
            // changes from such updates.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AndroidをWiFiで接続するかどうか
        /// </summary>
        private void checkBoxAndroidWifi_CheckedChanged(object sender, EventArgs e)
        {
            // The Wi-Fi checkbox and the port combo box of Android are independent controls. This
            // handler does not switch between serial and Wi-Fi input; it only runs the shared
            // assignment.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// AndroidのIPを変更する
        /// </summary>
        private void textBoxAndroidWifiIP_TextChanged(object sender, EventArgs e)
        {
            // This runs on each edit of the Android IP text, whether or not the Wi-Fi checkbox is
            // ticked at the time.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATS100を使うかどうか
        /// </summary>
        private void checkBoxATS100_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATS100のComPortを変更する
        /// </summary>
        private void comboBoxATS100Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATS100_WifiのIPを変更する
        /// </summary>
        private void textBoxATS100WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATS100をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxATS100Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// SP1を使うかどうか
        /// </summary>
        private void checkBoxSP1_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// SP1のComPortを変更する
        /// </summary>
        private void comboBoxSP1Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// SP1_WifiのIPを変更する
        /// </summary>
        private void textBoxSP1WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// SP1をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxSP1Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD2000を使うかどうか
        /// </summary>
        private void checkBoxRFD2000_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD2000のComPortを変更する
        /// </summary>
        private void comboBoxRFD2000Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD2000_WifiのIPを変更する
        /// </summary>
        private void textBoxRFD2000WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD2000をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxRFD2000Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD8500を使うかどうか
        /// </summary>
        private void checkBoxRFD8500_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD8500のComPortを変更する
        /// </summary>
        private void comboBoxRFD8500Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD8500_WifiのIPを変更する
        /// </summary>
        private void textBoxRFD8500WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFD8500をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxRFD8500Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// a811を使うかどうか
        /// </summary>
        private void checkBoxa811_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// a811のComPortを変更する
        /// </summary>
        private void comboBoxa811Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// a811_WifiのIPを変更する
        /// </summary>
        private void textBoxa811WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// a811をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxa811Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        // NR800
        /// <summary>
        /// NR800を使うかどうか
        /// </summary>
        private void checkBoxNR800_CheckedChanged(object sender, EventArgs e)
        {
            // NR800 has use, port and power handlers but no IP handler. All three do the same
            // assignment.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// NR800のComPortを変更する
        /// </summary>
        private void comboBoxNR800Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// NR800の出力を変更する
        /// </summary>
        private void comboBoxNR800Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        /// <summary>
        /// 優先順位の設定
        /// </summary>
        private void pictureBox_Click(object sender, EventArgs e)
        {
            // The modifier state is tested as a bit mask. Alt with Ctrl or Shift also held still
            // passes, while a plain click without Alt does nothing at all.
            if ((ModifierKeys & Keys.Alt) == Keys.Alt) // Altが押されていたら
            {
                // sender must be a PictureBox with a parent control, or the cast or the Parent
                // access fails. The parent's Text is passed as the argument that identifies the
                // entry to priorityUp.
                priorityUp(((PictureBox)sender).Parent.Text);
            }
        }
        // RFR900
        /// <summary>
        /// RFR900を使うかどうか
        /// </summary>
        private void checkBoxRFR900_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFR900のComPortを変更する
        /// </summary>
        private void comboBoxRFR900Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFR900_WifiのIPを変更する
        /// </summary>
        private void textBoxRFR900WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// RFR900をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxRFR900Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// 12項目目移動
        /// </summary>
        private void pictureBox12_Click(object sender, EventArgs e)
        {

            // 200 lies between the two top positions this method uses, 157 and 268. Whichever of
            // the two states the box is in, a click moves it to the other one.
            if(pictureBox12.Location.Y<200)
            {
                // From the upper state, the box moves down to y 268 and shrinks to a height of
                // 163. Its bottom edge stays at 268 + 163 = 431.
                pictureBox12.Location = new Point(4, 268);
                pictureBox12.Size = new Size(195, 163);
            }
            else
            {
                // From the lower state, the box moves up to y 157 and grows to a height of 274.
                // Its bottom edge is again 157 + 274 = 431, so only the top edge moves between the
                // states.
                pictureBox12.Location = new Point(4, 157);
                pictureBox12.Size = new Size(195, 274);
            }

        }
        // ATM2000
        /// <summary>
        /// ATM2000を使うかどうか
        /// </summary>
        private void checkBoxATM2000_CheckedChanged(object sender, EventArgs e)
        {
            // ATM2000 follows the use, port and power pattern. Each of its three handlers assigns
            // _afterSetting without reading its control.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATM2000のComPortを変更する
        /// </summary>
        private void comboBoxATM2000Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// ATM2000の出力を変更する
        /// </summary>
        private void comboBoxATM2000Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        // MC3330R
        /// <summary>
        /// MC3330Rを使うかどうか
        /// </summary>
        private void checkBoxMC3330R_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MC3330RのComPortを変更する
        /// </summary>
        private void comboBoxMC3330RPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MC3330R_WifiのIPを変更する
        /// </summary>
        private void textBoxMC3330RWifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MC3330RをWiFiで接続するかどうか
        /// </summary>
        private void checkBoxMC3330RWifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        //KDC470
        /// <summary>
        /// KDC470を使うかどうか
        /// </summary>
        private void checkBoxKDC470_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// KDC470のComPortを変更する
        /// </summary>
        private void comboBoxKDC470Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// KDC470_WifiのIPを変更する
        /// </summary>
        private void textBoxKDC470WifiIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// KDC470をWiFiで接続するかどうか
        /// </summary>
        private void checkBoxKDC470Wifi_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        //a312
        /// <summary>
        /// a312を使うかどうか
        /// </summary>
        private void checkBoxa312_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }


        /// <summary>
        ///  a312のIPを変更する
        /// </summary>
        private void textBoxa312IP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }


        /// <summary>
        /// a312の出力を変更する
        /// </summary>
        private void comboBoxa312Pow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void buttona312Search_Click(object sender, EventArgs e)
        {
            // The using block disposes the search dialog when the block ends, whatever result the
            // dialog returned.
            using (A312Search f = new A312Search())
            {
                // ShowDialog blocks until the dialog closes. Only the OK result copies an address,
                // so Cancel or closing the window leaves the a312 IP box as it was.
                if(f.ShowDialog() == DialogResult.OK)
                {
                    // Assigning Text raises the box's TextChanged event when the value differs.
                    // That runs textBoxa312IP_TextChanged, so a searched address takes the same
                    // path as a typed one.
                    textBoxa312IP.Text = f.IPAddress;
                }
            }

        }
        //UTRSUN
        private void checkBoxUTRSUN_CheckedChanged(object sender, EventArgs e)
        {
            // The UTRSUN handlers have no summary but match the documented ones. The checkbox,
            // port combo box and power combo box each perform only this assignment.
            ChangeConnectSetting = _afterSetting;
        }
        private void comboBoxUTRSUNPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        private void comboBoxUTRSUNPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        private void checkBoxUTRSHR_CheckedChanged(object sender, EventArgs e)
        {
            // UTRSHR mirrors UTRSUN with its own checkbox, port and power controls. Each of them
            // does the same single assignment.
            ChangeConnectSetting = _afterSetting;
        }
        private void comboBoxUTRSHRPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        private void comboBoxUTRSHRPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }


        //TR3
        /// <summary>
        /// TR3を使うかどうか
        /// </summary>
        private void checkBoxTR3_CheckedChanged(object sender, EventArgs e)
        {
            // TR3 has only use and port handlers here. Both do the shared assignment.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// TR3のComPortを変更する
        /// </summary>
        private void comboBoxTR3Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        //MR11
        /// <summary>
        /// MR11を使うかどうか
        /// </summary>
        private void checkBoxMR11_CheckedChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// MR11のComPortを変更する
        /// </summary>
        private void comboBoxMR11Port_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }
        //OMRON
        /// <summary>
        /// OMRONを使うかどうか
        /// </summary>
        private void checkBoxOMRON_CheckedChanged(object sender, EventArgs e)
        {
            // OMRON combines a use checkbox, an IP text box and a power combo box. All three
            // handlers behave identically, and the IP text handler runs on each edit.
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// OmronのIPを変更する
        /// </summary>
        private void textBoxOmronIP_TextChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// Omronの出力を変更する
        /// </summary>
        private void comboBoxOmronPow_SelectedIndexChanged(object sender, EventArgs e)
        {
            ChangeConnectSetting = _afterSetting;
        }

        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースを破棄する場合は true を指定し、その他の場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            // The designer's components container is disposed only when disposing is true and the
            // container was created. On a finalizer-path call with disposing false, it is left
            // alone.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // base.Dispose runs whether or not the container existed, and it runs after the
            // container has been released.
            base.Dispose(disposing);
        }
    }
}
