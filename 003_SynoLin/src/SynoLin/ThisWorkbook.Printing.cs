/*
 * Prints RFID labels from the selected rows of the active sheet, one label per row, using one of
 * four printer set-ups. The printer is chosen from settings in the order Zebra, TELRIVIA, D81R and
 * then Brother. The printer's template and every selected row are checked before anything is sent,
 * and the user must confirm the label count. The same branch order is then taken again to open one
 * connection for the whole run and send each label. For each row, placeholders [[A]] to [[Z]] in
 * the template are filled with the text of columns A to Z, encode or read commands are added, and
 * any EPC read back is written into the configured read column. The column numbers and flags set
 * during the checks are shared with the send phase, and both phases walk the selection areas row
 * by row in the same order.
 */
using System;
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Excel = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;
using SynoLin.Properties;

using System.Management;


namespace SynoLin
{
    [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        #region EPC OPERATE
        /// <summary>
        /// Prints one label per selected row on whichever printer type is enabled in settings:
        /// Zebra first, then TELRIVIA, otherwise the Brother command path. The whole selection is
        /// validated before anything is sent, so a bad cell stops the run before any label is
        /// printed.
        /// </summary>
        private void printButton_Click(Office.CommandBarButton Ctrl, ref bool CancelDefault)
        {
            // While _nowSetting is true the click does nothing, so no label can be issued in that
            // state.
            if (_nowSetting) return;

            //対象シートと選択範囲
            Excel.Worksheet printSheet = null;
            // Declared dynamic, so Areas, Row and Rows.Count below are late-bound COM calls and
            // are only checked at run time.
            dynamic printRange = null;
            try
            {
                // A failing COM call here and a selection that is not a cell range (for example a
                // chart or shape) both end with no sheet or range, which returns below without a
                // message.
                printSheet = (Excel.Worksheet)Application.ActiveSheet;
                printRange = Application.Selection;
                if (!(printRange is Excel.Range)) printRange = null;
            }
            catch
            {
                printSheet = null;
                printRange = null;
            }
            if (printSheet == null || printRange == null)
            {
                return;
            }

            // A column number of 0 means the column is not configured, and all checks and sends
            // below test for greater than 0. Only the TELRIVIA branch sets encDataColumn and
            // encKeyColumn, so they stay 0 for the other printers.
            int writeColumn = 0;
            int readEpcColumn = 0;
            int encDataColumn = 0;
            int encKeyColumn = 0;
            Boolean isEncode = false;
            Boolean isASCII = false;

            if (_clientUtil.GetBoolValue("ZebraPrinter", Settings.Default.ZebraPrinter))
            {
                //ZPLチェック
                string zpl = _clientUtil.GetStrValue("ZebraZPL", Settings.Default.ZebraZPL);
                // This only checks that both markers are present. The send phase replaces ^XZ with
                // the per-row commands, so a template without it would get none.
                if (zpl.IndexOf("^XA") == -1 || zpl.IndexOf("^XZ") == -1)
                {
                    //ZPLの構文に誤りがあります。
                    MessageBox.Show("ZPLの構文に誤りがあります。", "ZPL", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                //exist data encode column
                writeColumn = _clientUtil.GetIntValue("ZebraPrinterWrite", Settings.Default.ZebraPrinterWrite);
                readEpcColumn = _clientUtil.GetIntValue("ZebraPrinterRead", Settings.Default.ZebraPrinterRead);
                isEncode = _clientUtil.GetBoolValue("ZebraPrinterEncode", Settings.Default.ZebraPrinterEncode);
                isASCII = _clientUtil.GetBoolValue("ZebraPrinterASCII", Settings.Default.ZebraPrinterASCII);

            }
            else if (_clientUtil.GetBoolValue("TELRIVIAPrinter", Settings.Default.TELRIVIAPrinter))
            {
                //SBPLチェック
                string sbpl = _clientUtil.GetStrValue("SATOSBPL", Settings.Default.SATOSBPL);
                // Same presence-only check for the TELRIVIA start and end markers; their order and
                // count are not verified.
                if (sbpl.IndexOf("^A") == -1 || sbpl.IndexOf("^Z") == -1)
                {
                    //SBPLの構文に誤りがあります。
                    MessageBox.Show("SBPLの構文に誤りがあります。", "SBPL", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                //exist data encode column
                writeColumn = _clientUtil.GetIntValue("TELRIVIAPrinterWrite", Settings.Default.TELRIVIAPrinterWrite);
                readEpcColumn = _clientUtil.GetIntValue("TELRIVIAPrinterRead", Settings.Default.TELRIVIAPrinterRead);
                encDataColumn = _clientUtil.GetIntValue("SATOEM4423", Settings.Default.SATOEM4423);
                encKeyColumn = _clientUtil.GetIntValue("TELRIVIACryptoKey", Settings.Default.TELRIVIACryptoKey);
                isEncode = _clientUtil.GetBoolValue("TELRIVIAPrinterEncode", Settings.Default.TELRIVIAPrinterEncode);
                isASCII = _clientUtil.GetBoolValue("TELRIVIAPrinterASCII", Settings.Default.TELRIVIAPrinterASCII);

            }
            else if (_clientUtil.GetBoolValue("D81RPrinter", Settings.Default.D81RPrinter))
            {
                // The D81R branch checks no template here. Its own template setting is read and
                // filled per row in the send phase.
                writeColumn = _clientUtil.GetIntValue("D81RPrinterWrite", Settings.Default.D81RPrinterWrite);
                readEpcColumn = _clientUtil.GetIntValue("D81RPrinterRead", Settings.Default.D81RPrinterRead);
                isEncode = _clientUtil.GetBoolValue("D81RPrinterEncode", Settings.Default.D81RPrinterEncode);
                isASCII = _clientUtil.GetBoolValue("D81RPrinterASCII", Settings.Default.D81RPrinterASCII);
            }
            else
            {
                //FBPLチェック
                string[] fbpls = _clientUtil.GetStrValue("BrotherFBPL", Settings.Default.BrotherFBPL).Split(@"\n".ToCharArray());
                // Each required keyword sets its own bit: SIZE sets 0x01, GAP sets 0x02 and CLS
                // sets 0x04. Only all three together reach 0x07. A template with SIZE and CLS but
                // no GAP gives 0x05 and is rejected.
                int fbplFlags = 0;
                foreach (string fbpl in fbpls)
                {
                    // StartsWith is case-sensitive and only matches a keyword at the very start of
                    // a piece.
                    if (fbpl.StartsWith("SIZE")) fbplFlags |= 0x01;
                    if (fbpl.StartsWith("GAP")) fbplFlags |= 0x02;
                    if (fbpl.StartsWith("CLS")) fbplFlags |= 0x04;
                }
                if (fbplFlags < 0x07)
                {
                    //FBPLには SIZE と GAP と CLS を入れてください。
                    MessageBox.Show("FBPLには SIZE と GAP と CLS を入れてください。", "FBPL", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                //exist data encode column
                writeColumn = _clientUtil.GetIntValue("BrotherPrinterWrite", Settings.Default.BrotherPrinterWrite);
                readEpcColumn = _clientUtil.GetIntValue("BrotherPrinterRead", Settings.Default.BrotherPrinterRead);
                isEncode = _clientUtil.GetBoolValue("BrotherPrinterEncode", Settings.Default.BrotherPrinterEncode);
                isASCII = _clientUtil.GetBoolValue("BrotherPrinterASCII", Settings.Default.BrotherPrinterASCII);

                // Only the Brother path rejects encoding and reading together; Zebra and TELRIVIA
                // allow both in one label.
                if (isEncode && readEpcColumn > 0)
                {
                    MessageBox.Show("エンコードと読取は同時に実行できません。", "FBPL", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
            }


            //印刷チェック
            int printCount = 0;
            // Counts and checks every row of every area. A row that lies in two overlapping areas
            // is counted twice and is later printed twice.
            for (int aidx = 1; aidx <= printRange.Areas.Count; aidx++)
            {
                // Walks from the area's first row through Row + Rows.Count - 1. An area of rows 5
                // to 7 has Row 5 and Count 3, so ridx takes the values 5, 6 and 7. The columns of
                // the selection are not used.
                for (int ridx = printRange.Areas[aidx].Row; ridx < printRange.Areas[aidx].Row + printRange.Areas[aidx].Rows.Count; ridx++)
                {
                    printCount++;
                    string writeValue = "";
                    if (writeColumn > 0)
                    {
                        // Range.Text is the displayed text, so the cell's number format and column
                        // width shape the value that is checked and encoded.
                        writeValue = printSheet.Cells[ridx, writeColumn].Text.ToString();
                    }

                    //check read column
                    if (readEpcColumn > 0)
                    {
                        // In each row the read column must start empty, because the EPC read from
                        // the tag is written into that cell.
                        if (printSheet.Cells[ridx, readEpcColumn].Text.ToString().Trim().Length > 0)
                        {
                            //"読取EPC入力が指定されていますが、データが空でないセルがあります。"
                            MessageBox.Show("読取EPC入力が指定されていますが、データが空でないセルがあります。", "読取り", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                    }

                    //encode check
                    if (isEncode)
                    {
                        // TELRIVIA can encode from the NDEF column alone; the other printers leave
                        // encDataColumn at 0, so they need a write column.
                        if (writeColumn == 0 && encDataColumn == 0)
                        {
                            //"エンコードが指定されていますが、エンコードデータ列の設定がありません。"
                            MessageBox.Show("エンコードが指定されていますが、エンコードデータ列の設定がありません。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                        // A write column is configured, but this row's cell is blank or only
                        // whitespace.
                        if (writeColumn > 0 && writeValue.Trim().Length == 0)
                        {
                            // エンコードが指定されていますが、データが空のセルがあります。
                            MessageBox.Show("エンコードが指定されていますが、データが空のセルがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }

                        // For TELRIVIA, every row also needs text in the NDEF data column.
                        if (encDataColumn > 0 && printSheet.Cells[ridx, encDataColumn].Text.ToString().Trim().Length == 0)
                        {
                            // EM4425 NDEF が指定されていますが、データが空のセルがあります。
                            MessageBox.Show("EM4425 NDEF が指定されていますが、データが空のセルがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                        // The key cell may be blank or exactly 32 characters, which is 16 bytes as
                        // two characters per byte. Only its length is checked, not its characters.
                        if (encKeyColumn > 0 && printSheet.Cells[ridx, encKeyColumn].Text.ToString().Trim().Length != 0 && printSheet.Cells[ridx, encKeyColumn].Text.ToString().Trim().Length != 32)
                        {
                            // 暗号化キー が指定されていますが、１６バイトでないセルがあります。
                            MessageBox.Show("暗号化キー が指定されていますが、１６バイトでないセルがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                        if (writeColumn > 0)
                        {
                            //check data
                            if (isASCII) //ascii
                            {
                                // In ASCII mode the text must have an even length and at most 16
                                // (0x10) characters, which is 128 bits at 8 bits each. "ABCDEF"
                                // passes. An 18-character value passes the odd check but fails the
                                // length limit.
                                if (writeValue.Length % 2 == 1)
                                {
                                    //"ASCIIエンコードが指定されていますが、桁数が奇数のデータがあります。"
                                    MessageBox.Show("ASCIIエンコードが指定されていますが、桁数が奇数のデータがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                                if (writeValue.Length > 0x10)
                                {
                                    //"エンコードが指定されていますが、128bitを超えているデータがあります。"
                                    MessageBox.Show("エンコードが指定されていますが、128bitを超えているデータがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                            }
                            else
                            {
                                // In hex mode the value must have a multiple of 4 digits, contain
                                // only hex digits and have at most 32 (0x20) digits, since 32 × 4
                                // = 128 bits. A 24-digit EPC passes. A 30-digit value fails the
                                // multiple-of-4 check.
                                if (writeValue.Length % 4 != 0)
                                {
                                    // エンコードするデータの桁数は４の倍数である必要があります。
                                    MessageBox.Show("エンコードするデータの桁数は４の倍数である必要があります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                                if (!IsHexString(writeValue))
                                {
                                    // エンコードするデータは１６進数文字列である必要があります。
                                    MessageBox.Show("エンコードするデータは１６進数文字列である必要があります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                                if (writeValue.Length > 0x20)
                                {
                                    // エンコードが指定されていますが、128bitを超えているデータがあります。
                                    MessageBox.Show("エンコードが指定されていますが、128bitを超えているデータがあります。", "エンコード", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                            }
                        }
                    }
                }
            }

            // Shows a message when no rows were counted, so nothing is sent.
            if (printCount == 0)
            {
                MessageBox.Show("ラベルを発行するデータを選択してください。", "発行", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return;
            }

            // Only after every row has passed the checks does the user see the count. Cancel ends
            // the run before any connection is opened.
            if (MessageBox.Show(printCount.ToString() + "枚のラベルを発行します。よろしいですか？", "発行", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) != DialogResult.OK) return;

            // Tests the same flags in the same order as the check phase, so the branch taken here
            // uses the columns and flags loaded above.
            if (_clientUtil.GetBoolValue("ZebraPrinter", Settings.Default.ZebraPrinter))
            {
                try
                {
                    SharpZebra.Printing.IPrinter zebraConn = null;
                    try
                    {
                        // Tries a USB connector for the configured name first. If that constructor
                        // throws, it falls back to a network controller built from the same name.
                        zebraConn = new SharpZebra.Printing.UsbPrinterConnector(_clientUtil.GetStrValue("ZebraPrinterName", Settings.Default.ZebraPrinterName));
                    }
                    catch
                    {
                        zebraConn = new SharpZebra.Printing.NetworkPrinterController(_clientUtil.GetStrValue("ZebraPrinterName", Settings.Default.ZebraPrinterName));
                    }
                    // One connection serves all rows. The finally block below disconnects it.
                    zebraConn.SetConnected(true);
                    try
                    {
                    for (int aidx = 1; aidx <= printRange.Areas.Count; aidx++)
                    {
                        for (int ridx = printRange.Areas[aidx].Row; ridx < printRange.Areas[aidx].Row + printRange.Areas[aidx].Rows.Count; ridx++)
                        {
                            string writeValue = "";
                            // This reads the same setting as isEncode. The checks required
                            // writeColumn > 0 when encoding, because encDataColumn is 0 on this
                            // path.
                            if (_clientUtil.GetBoolValue("ZebraPrinterEncode", Settings.Default.ZebraPrinterEncode))
                            {
                                String writeText = printSheet.Cells[ridx, writeColumn].Text.ToString();
                                if (isASCII)
                                {
                                    // ^RFW writes the tag in ASCII (A) or hex (H) format, with the
                                    // cell text as field data between ^FD and ^FS.
                                    writeValue = "^RFW,A,0,1,A^FD" + writeText + "^FS";
                                }
                                else
                                {
                                    writeValue = "^RFW,H,0,1,A^FD" + writeText + "^FS";
                                }
                            }

                            //read epc
                            if (readEpcColumn > 0)
                            {
                                // Reads the tag in hex into field number 9 and has the printer
                                // return that field to the host, where the Read below picks it up.
                                writeValue += "^FN9^RFR,H^FS^HV9";
                            }

                            //zpl of printer
                            writeValue = _clientUtil.GetStrValue("ZebraZPL", Settings.Default.ZebraZPL).Replace(@"\n", "").Replace("\r\n", "").Replace("\n", "").Replace("^XZ", writeValue) + "^XZ";

                            //^FH^FD[[A]]^FS
                            for (int cidx = 1; writeValue.IndexOf("[[") > 0 && cidx <= 26; cidx++)
                            {
                                // Before this loop, line breaks were removed from the template,
                                // each ^XZ was replaced by the row commands, and one ^XZ was
                                // appended. The index cidx maps to the letter (char)(64 + cidx)
                                // and to the same column number, so [[C]] gets the text of column
                                // 3. The loop ends early once no "[[" is found past the start.
                                if (writeValue.IndexOf("[[" + (char)(64 + cidx) + "]]") > 0)
                                {
                                    // When the six characters before the first occurrence of a
                                    // placeholder are ^FH^FD, the cell text goes through
                                    // GetZPLBinaryString for a hex-escaped field. Replace then
                                    // changes every occurrence of that placeholder in the form
                                    // chosen by that first one.
                                    if (writeValue.Substring(writeValue.IndexOf("[[" + (char)(64 + cidx) + "]]") - 6, 6).Equals("^FH^FD"))
                                    {
                                        writeValue = writeValue.Replace(
                                                        "[[" + (char)(64 + cidx) + "]]",
                                                        GetZPLBinaryString(printSheet.Cells[ridx, cidx].Text.ToString())
                                        );
                                    }
                                    else
                                    {
                                        writeValue = writeValue.Replace(
                                                        "[[" + (char)(64 + cidx) + "]]",
                                                        printSheet.Cells[ridx, cidx].Text.ToString()
                                        );
                                    }

                                }
                            }

                            // Encoding.ASCII turns any non-ASCII character into '?', so such text
                            // reaches the printer only through the ^FH^FD form.
                            zebraConn.Send(Encoding.ASCII.GetBytes(writeValue));

                            //read
                            if (readEpcColumn > 0)
                            {
                                // The 0x400-byte buffer is replaced by the out argument of Read.
                                // Only the first count bytes it reports are decoded into the read
                                // column.
                                byte[] epc = new byte[0x400];
                                int count = zebraConn.Read(out epc);

                                printSheet.Cells[ridx, readEpcColumn] = Encoding.ASCII.GetString(epc, 0, count);
                            }


                        }
                    }
                    }
                    finally
                    {
                        // Reached after all rows, or when an exception ends the loop; labels sent
                        // before a failure stay printed.
                        zebraConn.SetConnected(false);
                    }
                }
                catch (Exception ex)
                {
                    // An exception from any row ends the remaining rows. Labels sent before it
                    // stay printed, and only the message is shown.
                    MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

            }
            else if (_clientUtil.GetBoolValue("TELRIVIAPrinter", Settings.Default.TELRIVIAPrinter))
            {
                try
                {
                    // The parameter value is filled field by field, with the address from
                    // settings, a fixed port of 1024 and a timeout of 3000 × 10 = 30000. A return
                    // value of 0 from open is treated as connected.
                    telrivia.pt.PtLan telriviaConn = new telrivia.pt.PtLan();
                    telrivia.pt.PtLanParam telriviaConnParam;
                    telriviaConnParam.IPaddress = _clientUtil.GetStrValue("SATOIP", Settings.Default.SATOIP);
                    telriviaConnParam.Port = 1024;
                    telriviaConnParam.Timeout = 3000 * 10;
                    if (telriviaConn.open(telriviaConnParam) == 0)
                    {
                        try
                        {
                        for (int aidx = 1; aidx <= printRange.Areas.Count; aidx++)
                        {
                            for (int ridx = printRange.Areas[aidx].Row; ridx < printRange.Areas[aidx].Row + printRange.Areas[aidx].Rows.Count; ridx++)
                            {
                                // The encode values stay empty strings unless encoding is on, and
                                // those empty strings are what outputLabel receives.
                                string writeSBPL = "";
                                string writeValue = "";
                                string encKeyValue = "";
                                string encDataValue = "";
                                if (isEncode)
                                {
                                    if (writeColumn > 0)
                                    {
                                        writeValue = printSheet.Cells[ridx, writeColumn].Text.ToString();
                                    }
                                    if (encKeyColumn > 0)
                                    {
                                        encKeyValue = printSheet.Cells[ridx, encKeyColumn].Text.ToString();
                                    }
                                    if (encDataColumn > 0)
                                    {
                                        encDataValue = printSheet.Cells[ridx, encDataColumn].Text.ToString();
                                    }
                                }

                                // The template is read again for each row, because the
                                // placeholders of the previous row were replaced in that string.
                                // Literal \n sequences and real line breaks are removed.
                                writeSBPL = _clientUtil.GetStrValue("SATOSBPL", Settings.Default.SATOSBPL).Replace(@"\n", "").Replace("\r\n", "").Replace("\n", "");
                                // The same A to Z placeholder filling as for Zebra, but every cell
                                // is inserted as plain text with no ^FH handling.
                                for (int cidx = 1; writeSBPL.IndexOf("[[") > 0 && cidx <= 26; cidx++)
                                {
                                    if (writeSBPL.IndexOf("[[" + (char)(64 + cidx) + "]]") > 0)
                                    {
                                        writeSBPL = writeSBPL.Replace(
                                                        "[[" + (char)(64 + cidx) + "]]",
                                                        printSheet.Cells[ridx, cidx].Text.ToString()
                                        );
                                    }

                                }


                                telrivia.pt.PtOutputResult result = telriviaConn.outputLabel(
                                                                            writeSBPL
                                                                            , _clientUtil.GetIntValue("TELRIVIAPrinterReadArea", Settings.Default.TELRIVIAPrinterReadArea)
                                                                            , writeValue
                                                                            , isASCII
                                                                            , encDataValue
                                                                            , encKeyValue
                                                                        );
                                // Only a Ret of 6 counts as success. On any other value a message
                                // is shown for the row and the loop goes on to the next row, and
                                // the read column is written only on success.
                                if (result.Ret != 6)
                                {
                                    MessageBox.Show("発行に失敗しました。", "ラベル発行", MessageBoxButtons.OK);
                                }
                                else if (readEpcColumn > 0)
                                {
                                    printSheet.Cells[ridx, readEpcColumn] = result.EPC;
                                }
                            }
                        }
                        }
                        finally
                        {
                            // Reached after all rows, or when an exception ends the loop.
                            telriviaConn.close();
                        }
                    }
                    else
                    {
                        // Nothing is printed when open returns a non-zero value.
                        MessageBox.Show("プリンタと接続できません。", "ラベル発行", MessageBoxButtons.OK);
                    }

                }
                catch (Exception ex)
                {
                    // This path adds the stack trace to the message text.
                    MessageBox.Show(ex.Message + ex.StackTrace, "ラベル発行", MessageBoxButtons.OK);
                }

            }
            else if (_clientUtil.GetBoolValue("D81RPrinter", Settings.Default.D81RPrinter))
            {
                try
                {
                    // Found by name as the Zebra is, and driven by Printing.D81RPrinter: the printer
                    // must report no status, and the tag is written or read before its label is sent.
                    SharpZebra.Printing.IPrinter d81rConn = null;
                    // A USB connector by name is tried first, with a network controller as
                    // fallback, as on the Zebra path.
                    string d81rName = _clientUtil.GetStrValue("D81RPrinterName", Settings.Default.D81RPrinterName);
                    try { d81rConn = new SharpZebra.Printing.UsbPrinterConnector(d81rName); }
                    catch { d81rConn = new SharpZebra.Printing.NetworkPrinterController(d81rName); }
                    d81rConn.SetConnected(true);
                    try
                    {
                    for (int aidx = 1; aidx <= printRange.Areas.Count; aidx++)
                    {
                        for (int ridx = printRange.Areas[aidx].Row; ridx < printRange.Areas[aidx].Row + printRange.Areas[aidx].Rows.Count; ridx++)
                        {
                            // A non-empty status becomes an exception. It stops the remaining
                            // rows, the finally block disconnects, and the outer catch shows the
                            // status text.
                            string status = Printing.D81RPrinter.CheckStatus(d81rConn);
                            if (status.Length > 0) throw new Exception(status);
                            // If the tag write fails, a message is shown and the row is skipped,
                            // so no label is sent for it. The checks guarantee a write column when
                            // encoding is on.
                            if (isEncode && !Printing.D81RPrinter.WriteEPC(d81rConn, isASCII, printSheet.Cells[ridx, writeColumn].Text.ToString()))
                            {
                                MessageBox.Show("発行に失敗しました。", "ラベル発行", MessageBoxButtons.OK);
                                continue;
                            }
                            // When encoding, the read column receives Printing.D81RPrinter.EPC
                            // instead of the result of a separate ReadEPC call.
                            if (readEpcColumn > 0) printSheet.Cells[ridx, readEpcColumn] = isEncode ? Printing.D81RPrinter.EPC : Printing.D81RPrinter.ReadEPC(d81rConn);
                            string label = _clientUtil.GetStrValue("D81RPrinterZPL", Settings.Default.D81RPrinterZPL).Replace(@"\n", "").Replace("\r\n", "").Replace("\n", "");
                            // All 26 letters are replaced in every row. The ^FH^FD-prefixed form
                            // is replaced first with the output of GetZPLBinaryString, and the
                            // plain form afterwards. Doing it the other way round would insert raw
                            // text after ^FH^FD.
                            for (int cidx = 1; cidx <= 26; cidx++)
                            {
                                string mark = "[[" + (char)(64 + cidx) + "]]";
                                string text = printSheet.Cells[ridx, cidx].Text.ToString();
                                label = label.Replace("^FH^FD" + mark, "^FH^FD" + GetZPLBinaryString(text)).Replace(mark, text);
                            }
                            // The template is sent as stored, with no ^XZ added as the Zebra path
                            // does.
                            d81rConn.Send(Encoding.ASCII.GetBytes(label));
                        }
                    }
                    }
                    finally
                    {
                        // Disconnects after the last row, or when a status or send exception
                        // leaves the loop.
                        d81rConn.SetConnected(false);
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                try
                {
                    // Connects to port 9100 at the configured address. A malformed address makes
                    // IPAddress.Parse throw, and the catch below reports it.
                    using (TcpClient client = new TcpClient())
                    {
                        client.Connect(IPAddress.Parse(_clientUtil.GetStrValue("BrotherIP", Settings.Default.BrotherIP)), 9100);
                        using (NetworkStream stream = client.GetStream())
                        {
                            // A read that waits longer than 3000 ms throws an IOException, which
                            // also ends the run in the catch below.
                            stream.ReadTimeout = 3000;
                            // Sends the status query once before any label, and continues only if
                            // the first reply byte is 0. On return, both using blocks dispose the
                            // stream and the client.
                            Byte[] sendBytes = Encoding.ASCII.GetBytes("\x1b!?");
                            stream.Write(sendBytes, 0, sendBytes.Length);
                            if (stream.ReadByte() != 0)
                            {
                                MessageBox.Show("プリンタがReady状態ではありません。", "ラベル発行", MessageBoxButtons.OK);
                                return;
                            }

                            // The template is loaded again at the start of each row, because the
                            // row's placeholders and RFID commands are written into this same
                            // string.
                            string writeFBPL = _clientUtil.GetStrValue("BrotherFBPL", Settings.Default.BrotherFBPL);
                            for (int aidx = 1; aidx <= printRange.Areas.Count; aidx++)
                            {
                                for (int ridx = printRange.Areas[aidx].Row; ridx < printRange.Areas[aidx].Row + printRange.Areas[aidx].Rows.Count; ridx++)
                                {
                                    string writeValue = "";
                                    writeFBPL = _clientUtil.GetStrValue("BrotherFBPL", Settings.Default.BrotherFBPL);

                                    //exists?
                                    int printerStatus = 32;
                                    // Sends the status query again and reads one byte, repeating
                                    // while the reply is 32. There is no retry limit here; only
                                    // the read timeout ends a silent printer.
                                    while (printerStatus == 32)
                                    {
                                        sendBytes = Encoding.ASCII.GetBytes("\x1b!?");
                                        stream.Write(sendBytes, 0, sendBytes.Length);
                                        printerStatus = stream.ReadByte();
                                    }

                                    // Fills [[A]] to [[Z]] from columns A to Z of the row as plain
                                    // text, using the same letter-to-column mapping as the other
                                    // paths.
                                    for (int cidx = 1; writeFBPL.IndexOf("[[") > 0 && cidx <= 26; cidx++)
                                    {
                                        if (writeFBPL.IndexOf("[[" + (char)(64 + cidx) + "]]") > 0)
                                        {
                                            writeFBPL = writeFBPL.Replace(
                                                            "[[" + (char)(64 + cidx) + "]]",
                                                            printSheet.Cells[ridx, cidx].Text.ToString()
                                            );
                                        }
                                    }

                                    //encode data
                                    if (isEncode)
                                    {
                                        //read value
                                        writeValue = printSheet.Cells[ridx, writeColumn].Text.ToString();

                                        if (isASCII)
                                        {
                                            // Inserts an RFID WRITE line before each "PRINT " in
                                            // the template, with the character count as its
                                            // length. A hex value "3000ABCD" gives RFID
                                            // WRITE,0,H,0,8,EPC,"3000ABCD". A template without
                                            // "PRINT " followed by a space gets no write command.
                                            writeFBPL = writeFBPL.Replace("PRINT ", "RFID WRITE,0,A,0," + writeValue.Length + ",EPC,\"" + writeValue + "\"\r\nPRINT ");
                                        }
                                        else
                                        {
                                            writeFBPL = writeFBPL.Replace("PRINT ", "RFID WRITE,0,H,0," + writeValue.Length + ",EPC,\"" + writeValue + "\"\r\nPRINT ");
                                        }
                                    }

                                    //epc output
                                    if (readEpcColumn > 0)
                                    {
                                        // Inserts an RFID READ line in the same way. Its reply
                                        // starts with "EPC", which the read-back below relies on.
                                        // The Brother checks reject encoding and reading together,
                                        // so only one of the two is inserted.
                                        writeFBPL = writeFBPL.Replace("PRINT ", "RFID READ,0,H,0,24,EPC,\"EPC\"\r\nPRINT ");
                                    }


                                    //exists?
                                    printerStatus = 32;
                                    // Waits again on the same status loop after the commands are
                                    // built and before they are sent.
                                    while (printerStatus == 32)
                                    {
                                        sendBytes = Encoding.ASCII.GetBytes("\x1b!?");
                                        stream.Write(sendBytes, 0, sendBytes.Length);
                                        printerStatus = stream.ReadByte();
                                    }


                                    // The stored template splits at each literal two-character \n
                                    // sequence. Each piece is sent as its own line ending in CRLF,
                                    // so "SIZE ...\nGAP ...\nCLS" becomes three command lines.
                                    foreach (string fbpl in writeFBPL.Split(new string[] { @"\n" }, StringSplitOptions.None))
                                    {
                                        sendBytes = Encoding.ASCII.GetBytes(fbpl + "\r\n");
                                        stream.Write(sendBytes, 0, sendBytes.Length);
                                    }


                                    if (readEpcColumn > 0)
                                    {
                                        // Polls for up to 150 × 100 ms = 15 seconds for reply
                                        // data, then starts reading whether or not any has
                                        // arrived.
                                        for (int i = 0; !stream.DataAvailable && i < 150; i++) Thread.Sleep(100);
                                        string reply = "";
                                        // Collects bytes until the text is at least two characters
                                        // long and ends with CRLF. Any first character other than
                                        // 'E' is dropped, so stray bytes before the reply are
                                        // skipped. A stream that yields "\0EPC3000...\r\n" leaves
                                        // "EPC3000...\r\n", and a closed stream (-1) stops the
                                        // loop.
                                        while (reply.Length < 2 || !reply.EndsWith("\r\n"))
                                        {
                                            int value = stream.ReadByte();
                                            if (value == -1) break;
                                            reply += Convert.ToChar(value);
                                            if (reply.Length == 1 && reply != "E") reply = "";
                                        }
                                        // Strips the "EPC" prefix and the CRLF. A reply that does
                                        // not start with "EPC", including an empty one, is written
                                        // to the cell unchanged.
                                        if (reply.StartsWith("EPC")) reply = reply.Substring(3).Replace("\r\n", "");
                                        printSheet.Cells[ridx, readEpcColumn] = reply;
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any connection, timeout or send error ends the remaining rows. Labels
                    // already sent stay printed.
                    MessageBox.Show(ex.Message, "ラベル発行", MessageBoxButtons.OK);
                }
            }
        }
        #endregion
    }
}
