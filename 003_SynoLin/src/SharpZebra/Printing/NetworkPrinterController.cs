/*
 * Finds a Windows printer by name through WMI, resolves its TCP/IP port to a host address and port
 * number, and then exchanges raw bytes with it over one TCP connection. Callers must call
 * SetConnected(true) before Send or Read, and SetConnected(false) to close. The constructor throws
 * if no matching LAN port is found.
 */
using System;
using System.Management;
using System.Net.Sockets;

namespace SharpZebra.Printing
{
	/// <summary>
	/// LAN接続プリンターをコントロールするためのクラス
	/// </summary>
	public class NetworkPrinterController : IPrinter
	{
		private TcpClient tcpClient;
		// IPアドレスとポート番号
		private string ipAddress;
		private int portNumber;

		/// <summary>
		/// NetworkPrinterControllerクラスのコンストラクタ。ポート名がLANで始まるプリンターのみ制御できる。
		/// </summary>
		/// <param name="printerName">プリンタのシェア名</param>
		public NetworkPrinterController(string printerName)
		{
			// IPアドレスとポート番号を取得する
			ipAddress = "";
			ManagementObjectSearcher searcher1 = new ManagementObjectSearcher("Select * from Win32_Printer");
			foreach (ManagementObject printer in searcher1.Get())
			{
				if (printerName.Equals((string)printer["Name"])
					&& ((string)printer["PortName"]).StartsWith("LAN"))
				{
					ManagementObjectSearcher searcher2 = new ManagementObjectSearcher("Select * from Win32_TCPIPPrinterPort");
					foreach (ManagementObject tcpipPort in searcher2.Get())
					{
						if (((string)printer["PortName"]).Equals((string)tcpipPort["Name"]))
						{
							ipAddress = (string)tcpipPort["HostAddress"];
							portNumber = Convert.ToInt32(tcpipPort["PortNumber"]);
						}
					}
				}
			}

			// ipAddress stays empty unless a printer with this name has a port name starting with
			// LAN and a TCP/IP port entry of the same name; if several entries match, the last one
			// found is used.
			if (ipAddress.Length == 0)
			{
				throw new Exception("プリンタが見つかりません。");
			}
		}

		/// <summary>
		/// プリンターと通信開始、終了する。
		/// </summary>
		/// <param name="value">true:通信開始、false:通信終了</param>
		public void SetConnected(bool value)
		{
			if (value)
			{
				tcpClient = new TcpClient(ipAddress, portNumber);
			}
			else
			{
				if (tcpClient != null)
				{
					tcpClient.Close();
				}

				tcpClient = null;
			}
		}

		/// <summary>
		/// プリンターにデータを送信する。
		/// </summary>
		/// <param name="buffer">データ</param>
		/// <returns></returns>
		public int Send(byte[] buffer)
		{
			tcpClient.GetStream().Write(buffer, 0, buffer.Length);
			return 0;
		}

		/// <summary>
		/// プリンターからデータを受信する。
		/// </summary>
		/// <param name="buffer">受信データ</param>
		/// <returns></returns>
		public int Read(out byte[] buffer)
		{
			// Reads at most 1024 bytes per call and returns the count actually read; any further
			// bytes are left for the next Read.
			buffer = new byte[1024];
			return tcpClient.GetStream().Read(buffer, 0, buffer.Length);
		}
	}
}
