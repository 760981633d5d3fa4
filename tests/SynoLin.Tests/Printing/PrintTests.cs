using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using SynoLin.Tests.Workbook;
using Xunit;
using Office = Microsoft.Office.Core;

namespace SynoLin.Tests.Printing
{
	/// <summary>
	/// The print button (printButton_Click) from the program's start in the Excel host stand-in:
	/// the selected rows are printed on the fake printer that the settings point at, and the tag
	/// that the printer reads back lands in the read column.
	/// </summary>
	public class PrintTests
	{
		const string Epc = "112233445566778899AABBCC";
		const string Confirm = "発行: 2枚のラベルを発行します。よろしいですか？";
		static readonly string Wmi = Path.GetFullPath("print-wmi.txt");

		/// <summary>Rows 2 and 3: A a name, B a code, C the EPC to write.</summary>
		static string[,] Rows(string a2 = "品名", string c2 = Epc)
		{
			return new[,] { { a2, "X1", c2 }, { "Name", "X2", "0000111122223333" } };
		}

		/// <summary>Zebra over a USB port (a pty named as the printer's WMI port) and over the network
		/// (its WMI TCP/IP port at the fake): ^FH^FD[[A]] is hex-escaped, the tag written by ^RFW is
		/// read back by ^RFR/^HV into column D.</summary>
		[Theory]
		[InlineData("USB")]
		[InlineData("LAN")]
		public void Zebra(string port)
		{
			using (var lan = new FakePrinter("Zebra"))
			using (var usb = new Pty("USB041", "USBDEV041"))
			{
				FakePrinter printer = port == "USB" ? new FakePrinter("Zebra", usb.Device) : lan;
				File.WriteAllText(Wmi, "[Win32_Printer]\nName=ZD500R\nPortName=" + (port == "USB" ? "USB041" : "LAN_ZD") +
					"\n[Win32_TCPIPPrinterPort]\nName=LAN_ZD\nHostAddress=" + lan.Address + "\nPortNumber=" + lan.Port + "\n");
				string[] shown = Print(new Dictionary<string, string> {
					{ "ZebraPrinter", "True" }, { "ZebraPrinterName", "ZD500R" }, { "ZebraPrinterEncode", "True" },
					{ "ZebraPrinterWrite", "3" }, { "ZebraPrinterRead", "4" },
					{ "ZebraZPL", @"^XA\n^FO50,50^FH^FD[[A]]^FS\n^FO50,100^FD[[B]]^FS\n^XZ" } }, Rows(), out string[] read);
				Assert.Equal(new[] { Confirm }, shown);
				Assert.Equal(
					"^XA^FO50,50^FH^FD_E5_93_81_E5_90_8D^FS^FO50,100^FDX1^FS^RFW,H,0,1,A^FD" + Epc + "^FS^FN9^RFR,H^FS^HV9^XZ" +
					"^XA^FO50,50^FH^FD_4E_61_6D_65^FS^FO50,100^FDX2^FS^RFW,H,0,1,A^FD0000111122223333^FS^FN9^RFR,H^FS^HV9^XZ",
					printer.Received);
				Assert.Equal(new[] { Epc, "0000111122223333" }, read);
			}
		}

		/// <summary>TELRIVIA: PtLan on the fixed port 1024 of the fake; the job is the SBPL template with
		/// the EPC write before ^Z, and the tag read back goes to column D.</summary>
		[Fact]
		public void Telrivia()
		{
			using (var printer = new FakePrinter("TELRIVIA", 1024))
			{
				string[] shown = Print(new Dictionary<string, string> {
					{ "TELRIVIAPrinter", "True" }, { "SATOIP", printer.Address }, { "TELRIVIAPrinterEncode", "True" },
					{ "TELRIVIAPrinterWrite", "3" }, { "TELRIVIAPrinterRead", "4" },
					{ "SATOSBPL", @"^A\n^V100^H100^L0101^XM[[A]]\n^Q1^Z" } }, Rows(), out string[] read);
				Assert.Equal(new[] { Confirm }, shown);
				Assert.Equal(
					"\x05\x02\x001bA\x1bV100\x1bH100\x1bL0101\x1bXM品名\x1bQ1\x1bIP0e:h,epc:" + Epc + ";\x1bZ\x03\x05\x02\x001bA\x1bIP1,b:1;\x1bZ\x03" +
					"\x05\x02\x001bA\x1bV100\x1bH100\x1bL0101\x1bXMName\x1bQ1\x1bIP0e:h,epc:0000111122223333;\x1bZ\x03\x05\x02\x001bA\x1bIP1,b:1;\x1bZ\x03",
					printer.Received);
				Assert.Equal(new[] { Epc, "0000111122223333" }, read);
			}
		}

		/// <summary>Brother: raw TCP on the fixed port 9100; the status is polled while the printer
		/// answers busy, each template line goes out with CRLF, and RFID WRITE (encode) or RFID READ
		/// (read column, whose "EPC..." reply fills column D) goes before PRINT.</summary>
		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void Brother(bool encode)
		{
			using (var printer = new FakePrinter("Brother", 9100) { Statuses = "\0\x20\x20" })
			{
				string[] shown = Print(new Dictionary<string, string> {
					{ "BrotherPrinter", "True" }, { "BrotherIP", printer.Address }, { "BrotherPrinterEncode", encode.ToString() },
					{ "BrotherPrinterWrite", "3" }, { "BrotherPrinterRead", encode ? "0" : "4" },
					{ "BrotherFBPL", @"SIZE 100 mm,50 mm\nGAP 3 mm,0 mm\nCLS\nTEXT 10,10,""3"",0,1,1,""[[A]]""\nPRINT 1" } }, Rows("Name1"), out string[] read);
				Assert.Equal(new[] { Confirm }, shown);
				string rfid = encode ? "RFID WRITE,0,H,0,24,EPC,\"" + Epc + "\"\r\n" : "RFID READ,0,H,0,24,EPC,\"EPC\"\r\n";
				string rfid2 = encode ? "RFID WRITE,0,H,0,16,EPC,\"0000111122223333\"\r\n" : rfid;
				Assert.Equal(
					"\x1b!?\x1b!?\x1b!?\x1b!?\x1b!?SIZE 100 mm,50 mm\r\nGAP 3 mm,0 mm\r\nCLS\r\nTEXT 10,10,\"3\",0,1,1,\"Name1\"\r\n" + rfid + "PRINT 1\r\n" +
					"\x1b!?\x1b!?SIZE 100 mm,50 mm\r\nGAP 3 mm,0 mm\r\nCLS\r\nTEXT 10,10,\"3\",0,1,1,\"Name\"\r\n" + rfid2 + "PRINT 1\r\n",
					printer.Received);
				Assert.Equal(encode ? new[] { "", "" } : new[] { "E2000000000000000000AAAA", "E2000000000000000000AAAA" }, read);
			}
		}

		/// <summary>D81R, which existPrinter and the button's tooltip count as a printer: found by name
		/// as the Zebra is, driven by Printing.D81RPrinter (status, UHF WRITE checked by UHF QUERY),
		/// then its ZPL label; without encoding, UHF QUERY reads the tag into column D.</summary>
		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void D81R(bool encode)
		{
			using (var printer = new FakePrinter("D81R"))
			{
				File.WriteAllText(Wmi, "[Win32_Printer]\nName=D81R\nPortName=LAN_D\n[Win32_TCPIPPrinterPort]\nName=LAN_D\nHostAddress=" +
					printer.Address + "\nPortNumber=" + printer.Port + "\n");
				string[] shown = Print(new Dictionary<string, string> {
					{ "D81RPrinter", "True" }, { "D81RPrinterName", "D81R" }, { "D81RPrinterEncode", encode.ToString() },
					{ "D81RPrinterWrite", "3" }, { "D81RPrinterRead", "4" },
					{ "D81RPrinterZPL", @"^XA\n^FO50,50^FH^FD[[A]]^FS\n^XZ" } }, Rows(), out string[] read);
				Assert.Equal(new[] { Confirm }, shown);
				Assert.Equal(
					"\x1b!?" + (encode ? "UHF WRITE H,1,14,E,3000" + Epc + "\r\n" : "") + "UHF QUERY H,0,0\r\n^XA^FO50,50^FH^FD_E5_93_81_E5_90_8D^FS^XZ" +
					"\x1b!?" + (encode ? "UHF WRITE H,1,10,E,20000000111122223333\r\n" : "") + "UHF QUERY H,0,0\r\n^XA^FO50,50^FH^FD_4E_61_6D_65^FS^XZ",
					printer.Received);
				Assert.Equal(encode ? new[] { Epc, "0000111122223333" } : new[] { "E2000000000000000000AAAA", "E2000000000000000000AAAA" }, read);
			}
		}

		/// <summary>The template and data checks before anything is printed, and the confirmation's
		/// Cancel: each shows its message and nothing reaches the printer.</summary>
		[Theory]
		[InlineData("ZebraPrinter=True|ZebraZPL=^XA^FDx^FS", "", "ZPL: ZPLの構文に誤りがあります。")]
		[InlineData("TELRIVIAPrinter=True|SATOSBPL=^A^XMx", "", "SBPL: SBPLの構文に誤りがあります。")]
		[InlineData("BrotherPrinter=True|BrotherFBPL=SIZE 1\\nGAP 1\\nPRINT 1", "", "FBPL: FBPLには SIZE と GAP と CLS を入れてください。")]
		[InlineData("BrotherPrinter=True|BrotherPrinterEncode=True|BrotherPrinterWrite=3|BrotherPrinterRead=4", "", "FBPL: エンコードと読取は同時に実行できません。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterRead=2", "", "読取り: 読取EPC入力が指定されていますが、データが空でないセルがあります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True", "", "エンコード: エンコードが指定されていますが、エンコードデータ列の設定がありません。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=4", "", "エンコード: エンコードが指定されていますが、データが空のセルがあります。")]
		[InlineData("TELRIVIAPrinter=True|TELRIVIAPrinterEncode=True|SATOEM4423=4", "", "エンコード: EM4425 NDEF が指定されていますが、データが空のセルがあります。")]
		[InlineData("TELRIVIAPrinter=True|TELRIVIAPrinterEncode=True|TELRIVIAPrinterWrite=3|TELRIVIACryptoKey=2", "", "エンコード: 暗号化キー が指定されていますが、１６バイトでないセルがあります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=3|ZebraPrinterASCII=True", "ABC", "エンコード: ASCIIエンコードが指定されていますが、桁数が奇数のデータがあります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=3|ZebraPrinterASCII=True", "ABCDEFGH123456789X", "エンコード: エンコードが指定されていますが、128bitを超えているデータがあります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=3", "ABCDE", "エンコード: エンコードするデータの桁数は４の倍数である必要があります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=3", "ABCG", "エンコード: エンコードするデータは１６進数文字列である必要があります。")]
		[InlineData("ZebraPrinter=True|ZebraPrinterEncode=True|ZebraPrinterWrite=3", Epc + "1122334455667788", "エンコード: エンコードが指定されていますが、128bitを超えているデータがあります。")]
		[InlineData("BrotherPrinter=True", "", "")]
		public void Checks(string settings, string write, string message)
		{
			using (var printer = new FakePrinter("Brother", 9100))
			{
				string[] shown = Print(Settings(settings, printer), Rows(c2: write.Length > 0 ? write : Epc), out string[] read, DialogResult.Cancel);
				Assert.Equal(message.Length > 0 ? new[] { message } : new[] { Confirm }, shown);
				Assert.Equal("", printer.Received);
			}
		}

		/// <summary>A printer that is not there, not ready or reports a fault: after the confirmation
		/// each printer path shows its message and prints nothing.</summary>
		[Theory]
		[InlineData("ZebraPrinter=True|ZebraPrinterName=ZD500R", "エラー: プリンタが見つかりません。")]
		[InlineData("TELRIVIAPrinter=True|SATOIP=127.0.200.1", "ラベル発行: プリンタと接続できません。")]
		[InlineData("BrotherPrinter=True", "ラベル発行: プリンタがReady状態ではありません。")]
		[InlineData("D81RPrinter=True|D81RPrinterName=D81R", "エラー: Out of Paper")]
		public void PrinterFaults(string settings, string message)
		{
			using (var printer = new FakePrinter(settings.StartsWith("D81R") ? "D81R" : "Brother", settings.StartsWith("D81R") ? 0 : 9100) { Statuses = "\x04" })
			{
				File.WriteAllText(Wmi, "[Win32_Printer]\nName=D81R\nPortName=LAN_D\n[Win32_TCPIPPrinterPort]\nName=LAN_D\nHostAddress=" +
					printer.Address + "\nPortNumber=" + printer.Port + "\n");
				Assert.Equal(new[] { Confirm, message }, Print(Settings(settings, printer), Rows(), out string[] read));
				Assert.Equal(settings.StartsWith("BrotherPrinter") || settings.StartsWith("D81R") ? "\x1b!?" : "", printer.Received);
			}
		}

		/// <summary>Settings "key=value|..." over valid templates, with Brother's IP at the fake.</summary>
		static Dictionary<string, string> Settings(string settings, FakePrinter brother)
		{
			var set = new Dictionary<string, string> {
				{ "ZebraZPL", "^XA^XZ" }, { "SATOSBPL", "^A^Z" }, { "BrotherFBPL", @"SIZE 1\nGAP 1\nCLS\nPRINT 1" }, { "BrotherIP", brother.Address } };
			foreach (string[] kv in settings.Split('|').Select(s => s.Split(new[] { '=' }, 2))) set[kv[0]] = kv[1];
			return set;
		}

		/// <summary>Starts the program in the host with these settings, fills rows 2 and 3 of the
		/// sheet, selects A2:C3, checks that the print button shows, presses it with the message boxes
		/// answered, and gives the boxes shown and column D of both rows.</summary>
		static string[] Print(Dictionary<string, string> settings, string[,] rows, out string[] read, params DialogResult[] answers)
		{
			Environment.SetEnvironmentVariable("WMI_DATA_FILE", Wmi);
			try
			{
				using (var wb = new OpenWorkbook(string.Concat(settings.Select(kv => "<add key=\"" + kv.Key + "\" value=\"" + SecurityElement.Escape(kv.Value) + "\" />"))))
				using (var boxes = new MessageBoxes(answers.Length > 0 ? answers : new[] { DialogResult.OK }))
				{
					Worksheet sheet = wb.Window.Sheet;
					Assert.True(wb.OnUi(() =>
					{
						for (int r = 0; r < 2; r++)
							for (int c = 0; c < 3; c++)
								sheet.SetText(r + 2, c + 1, rows[r, c]);
						new Range(sheet, 2, 1, 3, 3).Select();
						return wb.Field<Office.CommandBarButton>("printButton").Visible;
					}));
					wb.Press("printButton");
					read = wb.OnUi(() => new[] { sheet.GetText(2, 4), sheet.GetText(3, 4) });
					return boxes.Shown;
				}
			}
			finally
			{
				Environment.SetEnvironmentVariable("WMI_DATA_FILE", null);
				File.Delete(Wmi);
			}
		}
	}
}
