using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace SynoLin.Tests
{
	/// <summary>
	/// A fake serial line for tests: a pair of pseudo-terminals joined by socat, with the symlink
	/// COM&lt;n&gt; in the working directory (which Mono's SerialPort opens for the name "COM&lt;n&gt;")
	/// and DEV&lt;n&gt; for the fake device, whose end is open here as <see cref="Device"/>.
	/// Needs socat, and LD_PRELOAD set to stubs/serial's shim (run-tests.sh sets it) so that
	/// SerialPort.Open works on a pseudo-terminal. Each test class picks port numbers no other test uses.
	/// Usage: using (var pty = new Pty(10)) { /* code opens "COM10"; device talks on pty.Device */ }
	/// </summary>
	public sealed class Pty : IDisposable
	{
		readonly Process _socat;
		readonly string _dev;

		public Pty(int n) : this("COM" + n, "DEV" + n) { }

		/// <summary>A line whose code end is the symlink portName (e.g. a USB printer port).</summary>
		public Pty(string portName, string deviceName)
		{
			PortName = portName;
			string dev = _dev = Path.Combine(Environment.CurrentDirectory, deviceName);
			_socat = Process.Start(new ProcessStartInfo("socat",
				"pty,link=" + PortName + ",raw,echo=0 pty,link=" + deviceName + ",raw,echo=0") { UseShellExecute = false });
			for (int i = 0; i < 100 && !(File.Exists(PortName) && File.Exists(dev)); i++)
				Thread.Sleep(50);
			Device = new FileStream(dev, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
		}

		/// <summary>The name the code under test opens, e.g. "COM10".</summary>
		public string PortName { get; }

		/// <summary>The fake device's end of the line (reads block until bytes come).</summary>
		public FileStream Device { get; }

		/// <summary>Writes bytes to the code under test at once.</summary>
		public void Send(byte[] data)
		{
			Device.Write(data, 0, data.Length);
			Device.Flush();
		}

		public void Dispose()
		{
			try { _socat.Kill(); _socat.WaitForExit(2000); } catch (InvalidOperationException) { }
			try { Device.Dispose(); } catch (IOException) { }
			File.Delete(PortName);
			File.Delete(_dev);
		}
	}
}
