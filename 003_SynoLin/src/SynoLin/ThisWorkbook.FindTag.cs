/*
 * Handles each tag reading raised by a reader or handheld: it captures the active worksheet, the
 * selected Range and a timestamp, then routes the reading by its prefix and by the sender's type.
 * Readings starting ">PI" or ">DU", a "DAC" reading from a SecurityLocker, and three-character ">"
 * commands each run their own branch and return. These branches paste pictures, call the upload,
 * download and configured macros, send selected rows to the device, move or edit the active cell,
 * and cycle or report combo1's mode. Any other reading is shown on tagButton and handled by
 * combo1.ListIndex: mode 1 writes the ID into column 1, mode 2 marks every cell that matches it,
 * and mode 3 only searches. Settings are read through _clientUtil, with the
 * Properties.Settings.Default value passed alongside each key. Results go back to the sender
 * through SendData, SendDownloadData, SendDataEx or SendDispInfo.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Security.Permissions;
using Excel = Microsoft.Office.Interop.Excel;

namespace SynoLin
{
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        /// <summary>
        /// タグを検出した際の処理
        /// </summary>
        /// <param name="sender">タグの種類</param>
        /// <param name="e">タグ情報等</param>
        void _eventMan_FindTag(object sender, FenbeLor.DorlatixHandyEventArgs e)
        {
            // While _nowSetting is true, every reading is ignored and nothing on the sheet
            // changes.
            if (_nowSetting == true)
            {
                return;
            }

            //空白タグ
            if (e.TagID.Length == 0)
            {
                // An empty ID is dropped here, and this check also has to stay: the Substring(0,
                // 1) test on special commands further down needs at least one character.
                return;
            }

            //現在日時
            string nowDT = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss");

            //アクティブシート
            Excel.Worksheet nowSheet = null;

            //アクティブシート上の選択範囲/セル
            object nowSelect = null;
            // Row and column of the top-left cell of the selection. Both stay 0 when the selection
            // is not a Range, but every branch that uses them first checks nowSelect.
            int nowRow = 0;
            int nowColumn = 0;

            // Type.Missing fills the unused optional parameters of Application.Run, so a macro
            // receives only the leading arguments actually given.
            object missing = Type.Missing;

            // If reading ActiveSheet or Selection throws, the catch clears both references, and
            // every sheet-dependent branch below then skips its work.
            try
            {
                //対象シートを取得
                nowSheet = Application.ActiveSheet as Excel.Worksheet;
                // Selection may be something other than cells, such as a shape, so only a Range is
                // kept.
                nowSelect = Application.Selection;

                //falseの場合は範囲選択なし
                if (nowSelect is Excel.Range)
                {
                    nowRow = ((Excel.Range)nowSelect).Row;
                    nowColumn = ((Excel.Range)nowSelect).Column;
                }
                else
                {
                    // A selection that is not a Range counts as no selection, which blocks picture
                    // pasting, memo output, cursor commands and all three tag modes.
                    nowSelect = null;
                }
            }
            catch
            {
                // Both are reset together so that a partly read state never reaches the later
                // checks.
                nowSheet = null;
                nowSelect = null;
            }


            //タグ有種別または写真
            if (sender is AT870Handy || sender is BHT1281)
            {
                // Base64 picture data begins at index 4, so the character at index 3 right after
                // ">PI" is not decoded. With ">PI:AAAA", only "AAAA" goes to FromBase64String.
                if (e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals(">PI"))
                {
                    // The picture needs a sheet and a Range to be placed on, so without them the
                    // reading ends here with no message.
                    if (nowSheet == null || nowSelect == null)
                    {
                        return;
                    }

                    /* 写真は一旦ファイルに保存してから貼り付け */

                    try
                    {
                    // The decoded bytes are wrapped in a MemoryStream so that a Bitmap can be
                    // built from them without a file.
                    Bitmap bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(e.TagID.Substring(4))));
                    // AddPicture takes a file path, so the image is first written as MyImage.jpg
                    // under the common application data folder.
                    StringBuilder sb = new StringBuilder(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
                    sb.Append("\\MyImage.jpg");
                    bitmap.Save(sb.ToString(), ImageFormat.Jpeg);
                    // The bitmap is released once the JPEG is on disk, because AddPicture reads
                    // only the file.
                    bitmap.Dispose();
                    // LinkToFile is false and SaveWithDocument is true, so the image is embedded
                    // and the file can be deleted right after. Left, Top, Width and Height come
                    // from the selection, so the picture is stretched to cover the whole selected
                    // range.
                    nowSheet.Shapes.AddPicture(sb.ToString(), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, (float)Convert.ToDouble(((Excel.Range)nowSelect).Left), (float)Convert.ToDouble(((Excel.Range)nowSelect).Top), (float)Convert.ToDouble(((Excel.Range)nowSelect).Width), (float)Convert.ToDouble(((Excel.Range)nowSelect).Height));
                    // The temporary file is removed only after a successful insert; if an earlier
                    // step throws, control jumps to the catch.
                    File.Delete(sb.ToString());
                    }
                    catch (Exception ex)
                    {
                        // A failure in decoding, saving or inserting is shown as a warning, and
                        // the reading still ends at the return below.
                        MessageBox.Show(ex.Message, string.Empty, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    // A ">PI" reading from a sender that is neither AT870Handy nor BHT1281 never
                    // reaches this return and continues down the later checks.
                    return;
                }
            }

            //追加機能
            if (sender is SecurityLocker && e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals("DAC") && _clientUtil.GetStrValue("CIDSMacro", Properties.Settings.Default.CIDSMacro).Length > 0)
            {
                //マクロ呼び出し
                object objRes = Application.Run(_clientUtil.GetStrValue("CIDSMacro", Properties.Settings.Default.CIDSMacro), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                // The macro named by the CIDSMacro setting receives the ID and the timestamp. Only
                // a non-empty string result goes back to the SecurityLocker; null, other types or
                // "" are dropped.
                if (objRes is string && (objRes as string).Length > 0)
                {
                    ((SecurityLocker)sender).SendData(objRes as string);
                }
                // A matching "DAC" reading is fully handled here and never reaches the tag display
                // or the mode switch.
                return;
            }

            //アップロード
            if (e.TagID.Length > 3 && e.TagID.Substring(0, 3).Equals(">DU"))
            {
                // ">DU" from any other sender is consumed by the return below without any action.
                if (sender is AT870Handy || sender is BHT1281)
                {
                    try
                    {
                    // Unlike the picture path, the upload payload starts right after the
                    // three-character prefix at index 3.
                    byte[] uploadBytes = Convert.FromBase64String(e.TagID.Substring(3));
                    // The decoded bytes are turned into text with code page 932 before that text
                    // is handed to the DataUpload macro as its only argument.
                    string uploadText = Encoding.GetEncoding(932).GetString(uploadBytes, 0, uploadBytes.Length);

                    //マクロ呼び出し
                    Application.Run("DataUpload", uploadText, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                    }
                    catch (Exception ex)
                    {
                        // Decode, text conversion and macro errors are reported here, and the
                        // reading still ends at the return below.
                        MessageBox.Show(ex.Message, string.Empty, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
                // Returns for every sender, so a ">DU" reading is never shown or written as a tag.
                return;
            }

            //特別機能
            if (e.TagID.Substring(0, 1).Equals(">") && e.TagID.Length == 3)
            {
                // Every exception in command handling is swallowed by this catch with no message,
                // unlike the picture and upload branches, which show a warning.
                try
                {
                    switch (e.TagID)
                    {
                        //ダウンロード
                        case ">DD":
                            if (sender is AT870Handy || sender is BHT1281)
                            {
                                // Seeded with a non-null object so that the while condition lets
                                // the first DataDownload call happen.
                                object objRes = new object();
                                // Pulls one result at a time from the DataDownload macro and
                                // forwards it to the device. The loop stops on null, on an empty
                                // string (not sent), or after sending "END". With results "A",
                                // "B", "END", the device gets three sends.
                                while (objRes != null)
                                {
                                    //マクロ呼び出し
                                    objRes = Application.Run("DataDownload", missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                    // Results are used as strings here; an empty string ends the
                                    // download without sending anything.
                                    if (objRes != null && (objRes as string).Length == 0)
                                    {
                                        break;
                                    }
                                    else if (objRes != null)
                                    {
                                        // The two handheld types have separate SendDownloadData
                                        // methods, so the sender is cast to whichever type it is.
                                        if (sender is AT870Handy)
                                        {
                                           ((AT870Handy)sender).SendDownloadData(objRes as string);
                                        }

                                        if (sender is BHT1281)
                                        {
                                            ((BHT1281)sender).SendDownloadData(objRes as string);
                                        }

                                        // "END" is forwarded to the device first and only then
                                        // ends the loop.
                                        if ((objRes as string).Equals("END"))
                                        {
                                            break;
                                        }
                                    }
                                }
                            }
                            break;


                        // ">DE" runs the DataDownloadEnd macro for handheld senders only; other
                        // senders get no action.
                        case ">DE":
                            if (sender is AT870Handy || sender is BHT1281)
                            {
                                //マクロ呼び出し
                                Application.Run("DataDownloadEnd", missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                            }
                            break;

                        //メモ
                        case ">SI":
                            // Without a sheet and a Range, nothing is sent, not even the closing
                            // SIEND.
                            if (nowSheet == null || nowSelect == null)
                            {
                                break;
                            }

                            if (sender is AT870Handy || sender is BHT1281)
                            {
                                // Areas is a one-based collection; a selection made of several
                                // blocks is walked one block at a time.
                                for (int n = 1; n <= ((Excel.Range)nowSelect).Areas.Count; n++)
                                {
                                    // Blocks taller than 100 rows are skipped entirely, so a
                                    // whole-column selection sends nothing from that block.
                                    if (((Excel.Range)nowSelect).Areas[n].Rows.Count > 100)
                                    {
                                        continue;
                                    }

                                    // Walks every row of the block, from its first row through Row
                                    // + Rows.Count - 1; a block of rows 3 to 5 gives i = 3, 4, 5.
                                    for (int i = ((Excel.Range)nowSelect).Areas[n].Row; i < ((Excel.Range)nowSelect).Areas[n].Row + ((Excel.Range)nowSelect).Areas[n].Rows.Count; i++)
                                    {
                                        //１列目の値を表示
                                        string strCell = nowSheet.Cells[i, ((Excel.Range)nowSelect).Areas[n].Column].Text.ToString();
                                        // SendDispInfo gets the sender, the sheet, the displayed
                                        // text from the block's first column and the row number,
                                        // once per row.
                                        SendDispInfo(sender, nowSheet, strCell, i);
                                    }
                                }
                            }
                            // SIEND closes the list and is sent to a handheld sender even when
                            // every block was skipped.
                            if (sender is AT870Handy)
                            {
                                ((AT870Handy)sender).SendData("SIEND");
                            }
                            if (sender is BHT1281)
                            {
                                ((BHT1281)sender).SendData("SIEND");
                            }
                            break;


                        default:
                            // Cursor, clear, key-macro, mode and input commands all need a sheet
                            // and a Range; without them the command is ignored.
                            if (nowSheet == null || nowSelect == null)
                            {
                                break;
                            }

                            switch (e.TagID)
                            {
                                //矢印キーの操作
                                case ">UP":
                                    // Up and left moves stop at row 1 and column 1; down and right
                                    // moves have no bound check here.
                                    if (nowRow > 1)
                                    {
                                        nowSheet.Cells[nowRow - 1, nowColumn].Select();
                                    }

                                    break;

                                case ">DW":
                                    nowSheet.Cells[nowRow + 1, nowColumn].Select();
                                    break;

                                case ">LF":
                                    if (nowColumn > 1)
                                    {
                                        nowSheet.Cells[nowRow, nowColumn - 1].Select();

                                    }

                                    break;

                                case ">RH":
                                    nowSheet.Cells[nowRow, nowColumn + 1].Select();
                                    break;

                                //クリア
                                case ">CL":
                                    // ClearContents empties only the value of the top-left
                                    // selected cell; its formatting is kept.
                                    nowSheet.Cells[nowRow, nowColumn].ClearContents();
                                    break;

                                case ">F6":
                                    // When the PanaMacroF6 setting is empty, ">F6" does nothing;
                                    // otherwise that macro runs with no arguments.
                                    if (_clientUtil.GetStrValue("PanaMacroF6", Properties.Settings.Default.PanaMacroF6).Length > 0)
                                    {
                                        //マクロ呼び出し
                                        Application.Run(_clientUtil.GetStrValue("PanaMacroF6", Properties.Settings.Default.PanaMacroF6), missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                    }
                                    break;

                                case ">F7":
                                    // Same pattern as ">F6", using the PanaMacroF7 setting.
                                    if (_clientUtil.GetStrValue("PanaMacroF7", Properties.Settings.Default.PanaMacroF7).Length > 0)
                                    {
                                        //マクロ呼び出し
                                        Application.Run(_clientUtil.GetStrValue("PanaMacroF7", Properties.Settings.Default.PanaMacroF7), missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                    }
                                    break;


                                //モードチェンジ
                                case ">MD":
                                    // Cycles the mode 1 → 2 → 3 → 1; any other index, including 0,
                                    // resets to mode 1. With mode 3 active, ">MD" selects mode 1.
                                    switch (combo1.ListIndex)
                                    {
                                        case 1:
                                            combo1.ListIndex = 2;
                                            break;

                                        case 2:
                                            combo1.ListIndex = 3;
                                            break;

                                        case 3:
                                            combo1.ListIndex = 1;
                                            break;

                                        default:
                                            combo1.ListIndex = 1;
                                            break;
                                    }
                                    break;


                                case ">ST":
                                    //仕様同期
                                    if (!(sender is HandyClass))
                                    {
                                        break;
                                    }

                                    ((HandyClass)sender).SendIndex(combo1.ListIndex);
                                    break;
                            }

                            //セルの入力
                            if (e.TagID.Substring(0, 2).Equals(">I"))
                            {
                                // Every command reaching this point is also checked for ">I", and
                                // the third character is appended to the cell's displayed text.
                                // With "12" shown and ">I5" scanned, the cell becomes "125".
                                // Because Text is the formatted display, the written value is that
                                // text, not the underlying value.
                                nowSheet.Cells[nowRow, nowColumn] = nowSheet.Cells[nowRow, nowColumn].Text.ToString() + e.TagID.Substring(2, 1);
                            }
                            break;
                    }
                }
                catch
                {
                    // Errors from any command end the reading silently.
                    return;
                }
                // Every three-character ">" command ends here and never reaches the tag display.
                return;
            }


            //タグID表示
            tagButton.Caption = e.TagID;
            // Visible is set false and then true after the caption change, so the button always
            // ends up visible.
            tagButton.Visible = false;
            tagButton.Visible = true;


            // Failures in the mode handling, such as Excel errors or macro errors, are caught by
            // the warning handler at the end.
            try
            {
                // With no usable sheet or Range, the tag is shown but only sound 1 is played.
                if (nowSheet == null || nowSelect == null)
                {
                    PlaySound(1);
                    return;
                }

                // combo1.ListIndex picks the mode; indexes other than 1, 2 and 3 do nothing after
                // the display.
                switch (combo1.ListIndex)
                {
                    //現在位置情報入力
                    case 1:
                        // Sound 1 plays before the duplicate check, so it is heard even when the
                        // ID is then skipped.
                        PlaySound(1);

                        //重複チェック
                        if (_clientUtil.GetBoolValue("Duplicate", Properties.Settings.Default.Duplicate) || _clientUtil.GetBoolValue("DuplicateIgnore", Properties.Settings.Default.DuplicateIgnore))
                        {
                            // Searching after A1 wraps around the sheet, so every cell is checked
                            // for a whole, case-insensitive match of the displayed value.
                            Excel.Range checkRange = nowSheet.Cells.Find(e.TagID, nowSheet.Cells[1, 1], Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlWhole, missing, Excel.XlSearchDirection.xlNext, false, missing, missing);
                            if (checkRange != null)
                            {
                                // The two options combine: Duplicate only warns and still writes;
                                // DuplicateIgnore skips the write and the later steps; with both
                                // on, the user is warned and the ID is skipped.
                                if (_clientUtil.GetBoolValue("Duplicate", Properties.Settings.Default.Duplicate))
                                {
                                    MessageBox.Show(Properties.Resources.Duplicate2 + "\r\n" + e.TagID, Properties.Resources.Duplicate1, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }

                                if (_clientUtil.GetBoolValue("DuplicateIgnore", Properties.Settings.Default.DuplicateIgnore))
                                {
                                    break;
                                }
                            }
                        }


                        // nowColumn is reused here as a row offset below the selected row,
                        // starting at 0 so that Replace mode writes on the selected row itself.
                        nowColumn = 0;

                        //上書き入力に設定されていなければ、スキャンした位置から空行を探す
                        if (_clientUtil.GetBoolValue("Replace", Properties.Settings.Default.Replace) == false)
                        {
                            // Moves down column 1 from the selected row until a cell shows no
                            // text. For example, selected row 5 with A5 and A6 filled and A7 blank
                            // gives offset 2, so the ID goes to A7. The selected column plays no
                            // part, and the scan has no upper row limit.
                            for (nowColumn = 0;; nowColumn++)
                            {
                                if (nowSheet.Cells[nowRow + nowColumn, 1].Text.ToString().Length == 0)
                                {
                                    break;
                                }
                            }
                        }

                        //セルの移動
                        nowSheet.Cells[nowRow + nowColumn, 1].Select();

                        //セルにID追加
                        nowSheet.Cells[nowRow + nowColumn, 1] = e.TagID;

                        //列幅自動調整
                        if (_clientUtil.GetBoolValue("AutoCellWidth", Properties.Settings.Default.AutoCellWidth))
                        {
                            // AutoFit runs only on column 1, the column just written.
                            nowSheet.Cells[nowRow + nowColumn, 1].EntireColumn.AutoFit();
                        }

                        //ACRにNDEF情報を書き込む
                        if (sender.Equals(_acr122) && _clientUtil.GetIntValue("ACRNDEF", Properties.Settings.Default.ACRNDEF) > 0)
                        {
                            // ACRNDEF holds a column number. The text is read from that column on
                            // the originally selected row nowRow, not on the row where the ID was
                            // written. It is trimmed, and a blank result writes nothing.
                            string strVal = nowSheet.Cells[nowRow, _clientUtil.GetIntValue("ACRNDEF", Properties.Settings.Default.ACRNDEF)].Text.ToString().Trim();
                            if (strVal.Length > 0)
                            {
                                try
                                {
                                    // The ACRNDEFLock setting is passed as WriteNDEF's second
                                    // argument.
                                    _acr122.WriteNDEF(strVal, _clientUtil.GetBoolValue("ACRNDEFLock", Properties.Settings.Default.ACRNDEFLock));
                                }
                                catch (Exception ex)
                                {
                                    // A failed write is reported, and processing continues to the
                                    // ExecMacro1 step.
                                    MessageBox.Show(ex.Message, Properties.Resources.WriteFailed, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }
                            }
                        }

                        //TOKINにNDEF情報を書き込む
                        if (sender.Equals(_tokin) && _clientUtil.GetIntValue("TOKINNDEF", Properties.Settings.Default.TOKINNDEF) > 0)
                        {
                            // Same rule as the ACR branch, using the TOKINNDEF column and the
                            // TOKINNDEFLock flag.
                            string strVal = nowSheet.Cells[nowRow, _clientUtil.GetIntValue("TOKINNDEF", Properties.Settings.Default.TOKINNDEF)].Text.ToString().Trim();
                            if (strVal.Length > 0)
                            {
                                try
                                {
                                    _tokin.WriteNDEF(strVal, _clientUtil.GetBoolValue("TOKINNDEFLock", Properties.Settings.Default.TOKINNDEFLock));
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message, Properties.Resources.WriteFailed, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }
                            }
                        }

                        // ExecMacro1 runs after the ID is in place and receives the ID and the
                        // timestamp; its result is not used.
                        if (_clientUtil.GetBoolValue("ExecMacro1", Properties.Settings.Default.ExecMacro1) && _clientUtil.GetStrValue("ExecMacro1Name", Properties.Settings.Default.ExecMacro1Name).Length > 0)
                        {
                            //マクロ呼び出し
                            Application.Run(_clientUtil.GetStrValue("ExecMacro1Name", Properties.Settings.Default.ExecMacro1Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                        }

                        break;


                    //構成情報突合せチェック/DHT126S表示対応
                    case 2:
                        //セルの移動
                        if (nowSelect == null)
                        {
                            break;
                        }

                        // Same whole-sheet, whole-value, case-insensitive search as the duplicate
                        // check; the first match anchors the loop below.
                        Excel.Range findRange = nowSheet.Cells.Find(e.TagID, nowSheet.Cells[1, 1], Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlWhole, missing, Excel.XlSearchDirection.xlNext, false, missing, missing);
                        if (findRange == null)
                        {
                            // On a miss, sound 1 plays and the optional ExecMacro5 gets the ID and
                            // the timestamp. A non-empty string result is sent back only to a
                            // HandyClass sender.
                            PlaySound(1);
                            //構成情報リストに存在しない場合
                            if (_clientUtil.GetBoolValue("ExecMacro5", Properties.Settings.Default.ExecMacro5) && _clientUtil.GetStrValue("ExecMacro5Name", Properties.Settings.Default.ExecMacro5Name).Length > 0)
                            {
                                //マクロ呼び出し
                                object objRes = Application.Run(_clientUtil.GetStrValue("ExecMacro5Name", Properties.Settings.Default.ExecMacro5Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                if (objRes != null && sender is HandyClass && (objRes as string).Length > 0)
                                {
                                    ((HandyClass)sender).SendData(objRes as string);
                                }

                            }
                        }
                        else
                        {
                            // The absolute address of the first match is kept so that the loop
                            // below can tell when FindNext has wrapped back to it.
                            string firstAddress = findRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);

                            findRange.Select();

                            //背景色を変える
                            if (_clientUtil.GetBoolValue("ChangeBackColor", Properties.Settings.Default.ChangeBackColor))
                            {
                                // ColorTranslator.ToOle turns the configured FillColor into the
                                // OLE color value that Interior.Color expects.
                                findRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(_clientUtil.GetColorValue("FillColor", Properties.Settings.Default.FillColor));
                            }

                            //スキャン日時の記録
                            if (_clientUtil.GetBoolValue("InputTime", Properties.Settings.Default.InputTime))
                            {
                                // nowColumn now means a column offset to the right of the match;
                                // -1 means no timestamp is written.
                                nowColumn = -1;
                                // With InputTimeReplace on, the timestamp goes into the cell
                                // directly right of the match, unless the match is in column 65535
                                // or beyond.
                                if (_clientUtil.GetBoolValue("InputTimeReplace", Properties.Settings.Default.InputTimeReplace))
                                {
                                    //行終端に記録された場合は無視
                                    if (findRange.Column < 65535)
                                    {
                                        nowColumn = 1;
                                    }
                                }
                                else
                                {
                                    // Otherwise the first cell to the right that shows no text
                                    // gets the timestamp, scanning up to column 65535. A match in
                                    // C4 with D4 filled and E4 blank gives offset 2, so the time
                                    // goes to E4; if none is blank, nothing is written.
                                    for (int i = (findRange.Column + 1); i < 65536; i++)
                                    {
                                        if (nowSheet.Cells[findRange.Row, i].Text.ToString().Length == 0)
                                        {
                                            nowColumn = i - findRange.Column;
                                            break;
                                        }
                                    }
                                }

                                if (nowColumn > 0)
                                {
                                    nowSheet.Cells[findRange.Row, findRange.Column + nowColumn] = nowDT;
                                }
                            }

                            //DHT126Sに表示
                            if (sender.Equals(_dht126s) && _clientUtil.GetIntValue("DHT126SDisp1", Properties.Settings.Default.DHT126SDisp1) > 0)
                            {
                                // DHT126SDisp1 names a column, and the displayed text of that
                                // column on the matched row is sent to _dht126s.
                                _dht126s.SendData(nowSheet.Cells[findRange.Row, _clientUtil.GetIntValue("DHT126SDisp1", Properties.Settings.Default.DHT126SDisp1)].Text.ToString());

                            }

                            //KDC200に表示
                            if (sender.Equals(_kdc200) && _clientUtil.GetIntValue("KDC200Disp1", Properties.Settings.Default.KDC200Disp1) > 0)
                            {
                                // Same as the display step above, for _kdc200 and the KDC200Disp1
                                // column.
                                _kdc200.SendData(nowSheet.Cells[findRange.Row, _clientUtil.GetIntValue("KDC200Disp1", Properties.Settings.Default.KDC200Disp1)].Text.ToString());
                            }

                            //端末に表示
                            if (sender is AT870Handy || sender is BHT1281)
                            {
                                // Handheld senders get the matched row via SendDispInfo, with the
                                // ID itself as the text.
                                SendDispInfo(sender, nowSheet, e.TagID, findRange.Row);
                            }


                            // ExecMacro3 runs once per match with the ID and the timestamp, and a
                            // non-empty string result goes back to a HandyClass sender.
                            if (_clientUtil.GetBoolValue("ExecMacro3", Properties.Settings.Default.ExecMacro3) && _clientUtil.GetStrValue("ExecMacro3Name", Properties.Settings.Default.ExecMacro3Name).Length > 0)
                            {
                                //マクロ呼び出し
                                object objRes = Application.Run(_clientUtil.GetStrValue("ExecMacro3Name", Properties.Settings.Default.ExecMacro3Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                if (objRes != null && sender is HandyClass && (objRes as string).Length > 0)
                                {
                                    ((HandyClass)sender).SendData(objRes as string);
                                }
                            }

                            //DHT126Sの表示
                            if (sender.Equals(_dht126s) && _clientUtil.GetIntValue("DHT126SWrite", Properties.Settings.Default.DHT126SWrite) > 0)
                            {
                                // Only text wrapped in square brackets is sent, with the brackets
                                // stripped: "[ABC]" sends "ABC", and "[]" sends an empty string.
                                string strVal = nowSheet.Cells[findRange.Row, _clientUtil.GetIntValue("DHT126SWrite", Properties.Settings.Default.DHT126SWrite)].Text.ToString();
                                if (strVal.Length > 1 && strVal.Substring(0, 1).Equals("[") && strVal.Substring(strVal.Length - 1).Equals("]"))
                                {
                                    ((DHT126S)(object)_dht126s).SendDataEx(strVal.Substring(1, strVal.Length - 2));
                                }
                            }

                            //同じIDを次行から検索する
                            Excel.Range searchRange = nowSheet.Cells.FindNext(findRange);
                            // FindNext reuses the settings of the previous Find and wraps around
                            // the sheet, so it eventually returns the first match again.
                            string newAddress = searchRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);

                            // Each further match gets the same steps as the first one. With
                            // matches in A2 and A9, only A9 is handled in the loop, then FindNext
                            // returns A2 and the loop ends.
                            while (newAddress.Equals(firstAddress) == false)
                            {
                                searchRange.Select();

                                //背景色を変える
                                if (_clientUtil.GetBoolValue("ChangeBackColor", Properties.Settings.Default.ChangeBackColor))
                                {
                                    searchRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(_clientUtil.GetColorValue("FillColor", Properties.Settings.Default.FillColor));
                                }

                                //スキャン日時の記録
                                if (_clientUtil.GetBoolValue("InputTime", Properties.Settings.Default.InputTime))
                                {
                                    nowColumn = -1;
                                    if (_clientUtil.GetBoolValue("InputTimeReplace", Properties.Settings.Default.InputTimeReplace))
                                    {
                                        //行終端に記録された場合は無視
                                        if (searchRange.Column < 65535)
                                        {
                                            nowColumn = 1;
                                        }
                                    }
                                    else
                                    {
                                        for (int i = (searchRange.Column + 1); i < 65536; i++)
                                        {
                                            if (nowSheet.Cells[searchRange.Row, i].Text.ToString().Length == 0)
                                            {
                                                nowColumn = i - searchRange.Column;
                                                break;
                                            }
                                        }
                                    }

                                    if (nowColumn > 0)
                                    {
                                        nowSheet.Cells[searchRange.Row, searchRange.Column + nowColumn] = nowDT;
                                    }
                                }

                                //DHT126Sに表示
                                if (sender.Equals(_dht126s) && _clientUtil.GetIntValue("DHT126SDisp1", Properties.Settings.Default.DHT126SDisp1) > 0)
                                {
                                    _dht126s.SendData(nowSheet.Cells[searchRange.Row, _clientUtil.GetIntValue("DHT126SDisp1", Properties.Settings.Default.DHT126SDisp1)].Text.ToString());
                                }

                                //KDC200に表示
                                if (sender.Equals(_kdc200) && _clientUtil.GetIntValue("KDC200Disp1", Properties.Settings.Default.KDC200Disp1) > 0)
                                {
                                    _kdc200.SendData(nowSheet.Cells[searchRange.Row, _clientUtil.GetIntValue("KDC200Disp1", Properties.Settings.Default.KDC200Disp1)].Text.ToString());
                                }

                                //端末に表示
                                if (sender is AT870Handy || sender is BHT1281)
                                {
                                    SendDispInfo(sender, nowSheet, e.TagID, searchRange.Row);
                                }


                                if (_clientUtil.GetBoolValue("ExecMacro3", Properties.Settings.Default.ExecMacro3) && _clientUtil.GetStrValue("ExecMacro3Name", Properties.Settings.Default.ExecMacro3Name).Length > 0)
                                {
                                    //マクロ呼び出し
                                    object objRes = Application.Run(_clientUtil.GetStrValue("ExecMacro3Name", Properties.Settings.Default.ExecMacro3Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                                    if (objRes != null && sender is HandyClass && (objRes as string).Length > 0)
                                    {
                                        ((HandyClass)sender).SendData(objRes as string);
                                    }
                                }


                                // Each step continues from the cell just handled, so the matches
                                // are visited in search order.
                                searchRange = nowSheet.Cells.FindNext(searchRange);
                                newAddress = searchRange.get_Address(true, true, Excel.XlReferenceStyle.xlA1, missing, missing);
                            }


                            // The loop selects each match in turn, so the first match is selected
                            // again at the end.
                            findRange.Select();
                        }

                        break;


                    //検索モード
                    case 3:
                        // Mode 3 only searches and gives feedback; it writes nothing to the sheet.
                        findRange = nowSheet.Cells.Find(e.TagID, nowSheet.Cells[1, 1], Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlWhole, missing, Excel.XlSearchDirection.xlNext, false, missing, missing);
                        if (findRange == null)
                        {
                            // On a miss, sound 1 plays and the optional ExecMacro4 gets the ID and
                            // the timestamp; its result is ignored.
                            PlaySound(1);
                            //検索データに存在しない場合の処理
                            if (_clientUtil.GetBoolValue("ExecMacro4", Properties.Settings.Default.ExecMacro4) && _clientUtil.GetStrValue("ExecMacro4Name", Properties.Settings.Default.ExecMacro4Name).Length > 0)
                            {
                                //マクロ呼び出し
                                Application.Run(_clientUtil.GetStrValue("ExecMacro4Name", Properties.Settings.Default.ExecMacro4Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                            }
                        }
                        else
                        {
                            // Sound 2 marks a hit, as opposed to sound 1 for a miss. The found
                            // cell is not selected in this mode.
                            PlaySound(2);
                            if (_clientUtil.GetBoolValue("FindMsgBox", Properties.Settings.Default.FindMsgBox))
                            {
                                MessageBox.Show(Properties.Resources.Found2, Properties.Resources.Found1, MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }

                            // ExecMacro2 runs after the optional message box closes, with the ID
                            // and the timestamp.
                            if (_clientUtil.GetBoolValue("ExecMacro2", Properties.Settings.Default.ExecMacro2) && _clientUtil.GetStrValue("ExecMacro2Name", Properties.Settings.Default.ExecMacro2Name).Length > 0)
                            {
                                //マクロ呼び出し
                                Application.Run(_clientUtil.GetStrValue("ExecMacro2Name", Properties.Settings.Default.ExecMacro2Name), e.TagID, nowDT, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
                            }
                        }
                        break;

                    default:
                        break;

                }


            }
            catch (Exception ex)
            {
                // Any Excel or macro failure during tag handling is shown to the user.
                MessageBox.Show(ex.Message, string.Empty, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
