using System;
using System.IO;
using System.Management;

namespace SharpZebra.Printing
{
	/// <summary>
	/// USB接続プリンターをコントロールするためのクラス。ポート名がUSBで始まるプリンターのみ制御できる。
	/// The port is opened by its name (for example USB001) as a device file, read and write.
	/// </summary>
	public class UsbPrinterConnector : IPrinter
	{
		private string portName;
		private FileStream stream;

		/// <summary>
		/// Throws when no printer of that name has a USB port, so the caller can fall back to the
		/// network controller.
		/// </summary>
		/// <param name="printerName">プリンタのシェア名</param>
		public UsbPrinterConnector(string printerName)
		{
			portName = "";
			ManagementObjectSearcher searcher = new ManagementObjectSearcher("Select * from Win32_Printer");
			foreach (ManagementObject printer in searcher.Get())
			{
				if (printerName.Equals((string)printer["Name"])
					&& ((string)printer["PortName"]).StartsWith("USB"))
				{
					portName = (string)printer["PortName"];
				}
			}

			if (portName.Length == 0)
			{
				throw new Exception("プリンタが見つかりません。");
			}
		}

		/// <summary>
		/// Opens the port; false when it cannot be opened.
		/// </summary>
		public bool BeginSend()
		{
			try
			{
				SetConnected(true);
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		public void SetConnected(bool value)
		{
			if (stream != null)
			{
				stream.Close();
			}
			// Unbuffered (size 1): Mono's FileStream on a device that cannot seek writes a buffered
			// reply back to the printer with the next label.
			stream = value ? new FileStream(portName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1) : null;
		}

		public int Send(byte[] buffer)
		{
			return Send(buffer, 0, buffer.Length);
		}

		/// <summary>
		/// Returns the count written.
		/// </summary>
		public int Send(byte[] buffer, int offset, int count)
		{
			stream.Write(buffer, offset, count);
			stream.Flush();
			return count;
		}

		/// <summary>
		/// Returns the count actually read, at most 1024.
		/// </summary>
		public int Read(out byte[] buffer)
		{
			buffer = new byte[1024];
			return stream.Read(buffer, 0, buffer.Length);
		}
	}
}
