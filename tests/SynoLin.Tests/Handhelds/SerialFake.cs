using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>
	/// A fake handheld on a pseudo-terminal (COM&lt;n&gt; for the code under test): it keeps every
	/// byte the code writes and sends the bytes or lines a test gives it.
	/// </summary>
	sealed class SerialFake : IDisposable
	{
		static readonly Encoding Cp932 = Encoding.GetEncoding(932);
		readonly Pty _pty;
		readonly List<byte> _got = new List<byte>();

		public SerialFake(int n)
		{
			_pty = new Pty(n);
			new Thread(Receive) { IsBackground = true }.Start();
		}

		void Receive()
		{
			byte[] buffer = new byte[4096];
			try
			{
				for (int c; (c = _pty.Device.Read(buffer, 0, buffer.Length)) > 0;)
					lock (_got)
						_got.AddRange(buffer.Take(c));
			}
			catch (Exception) { } // closed by Dispose
		}

		/// <summary>Everything the code has written so far.</summary>
		public byte[] Got
		{
			get { lock (_got) return _got.ToArray(); }
		}

		public string Text => Cp932.GetString(Got);

		public void Clear()
		{
			lock (_got)
				_got.Clear();
		}

		public void Send(params byte[] data) => _pty.Send(data);

		/// <summary>Sends a line as the handhelds end theirs: a bare LF.</summary>
		public void SendLine(string line) => Send(Cp932.GetBytes(line + "\n"));

		public bool WaitText(string text, int milliseconds = 8000) => Wait.Until(() => Text.Contains(text), milliseconds);

		/// <summary>Waits for the byte sequence among the bytes written.</summary>
		public bool WaitBytes(byte[] frame, int milliseconds = 8000) => Wait.Until(() => IndexOf(frame) >= 0, milliseconds);

		public int IndexOf(byte[] frame)
		{
			byte[] got = Got;
			for (int i = 0; i + frame.Length <= got.Length; i++)
				if (got.Skip(i).Take(frame.Length).SequenceEqual(frame))
					return i;
			return -1;
		}

		public void Dispose() => _pty.Dispose();
	}
}
