using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace SynoLin.Tests.Printing
{
	/// <summary>
	/// A fake RFID label printer: it keeps every byte it receives (<see cref="Received"/>) and holds
	/// one tag (<see cref="Tag"/>, its EPC in hex) that the jobs write and read, answering in the
	/// command language of its model:
	/// Zebra: a ZPL label ends with ^XZ; ^RFW,H|A,...^FD<data>^FS writes the tag, ^RFR with ^HV sends
	/// the tag back after the label.
	/// Brother: ESC ! ? is answered by one status byte (the next of <see cref="Statuses"/>, then 0;
	/// 32 is busy); CRLF lines; RFID WRITE,0,H|A,0,n,EPC,"data" writes the tag, RFID READ asks
	/// for it, and the next PRINT line sends it back as "EPC" + 24 hex digits + CRLF.
	/// TELRIVIA: ENQ is answered STX "00" status "000000" ETX (status 'A', online); a job STX ... ETX
	/// (ESC for ^) is answered ACK, writing the tag with ESC IP0e:h,epc:<hex>; and a job with
	/// ESC IP1 is answered STX tag ETX.
	/// D81R: ESC ! ? is answered 0; UHF WRITE H,1,n,E,<length 2 digits, 00, data> writes the tag,
	/// UHF QUERY sends it back (no line end).
	/// The TCP fake listens on a port of the loopback; <see cref="Serve"/> also talks on a stream.
	/// </summary>
	sealed class FakePrinter : IDisposable
	{
		readonly string _model;
		readonly TcpListener _listener;
		readonly MemoryStream _received = new MemoryStream();

		/// <summary>Listens on 127.0.0.1 at the port (0: any). A port that the code fixes may be
		/// busy on 127.0.0.1 (another run of the tests): then another address of the loopback
		/// network 127.0.0.0/8 is taken, which the printer's IP setting points at the same way.</summary>
		public FakePrinter(string model, int port = 0)
		{
			_model = model;
			for (int i = 1; _listener == null; i++)
			{
				var listener = new TcpListener(new IPAddress(new byte[] { 127, 0, (byte)(i / 250), (byte)(i % 250) }), port);
				try { listener.Start(); _listener = listener; }
				catch (SocketException) when (i < 1000) { }
			}
			new Thread(() =>
			{
				try { while (true) using (TcpClient client = _listener.AcceptTcpClient()) Serve(client.GetStream()); }
				catch (SocketException) { }
				catch (InvalidOperationException) { }
			}) { IsBackground = true }.Start();
		}

		/// <summary>A fake that talks only through <see cref="Serve"/> (a USB port).</summary>
		public FakePrinter(string model, Stream stream)
		{
			_model = model;
			new Thread(() => Serve(stream)) { IsBackground = true }.Start();
		}

		public string Address => ((IPEndPoint)_listener.LocalEndpoint).Address.ToString();
		public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;
		public volatile string Tag = "E2000000000000000000AAAA";
		public string Statuses = "";

		/// <summary>Everything received so far (Shift-JIS, which holds ASCII as it is).</summary>
		public string Received
		{
			get { lock (_received) return Encoding.GetEncoding(932).GetString(_received.ToArray()); }
		}

		/// <summary>Answers the commands that come on the stream until it ends.</summary>
		public void Serve(Stream stream)
		{
			var command = new StringBuilder();
			bool readPending = false;
			try
			{
				// Whole reads: Mono's FileStream (a USB port) writes back bytes left in its buffer by ReadByte.
				var chunk = new byte[4096];
				for (int n; (n = stream.Read(chunk, 0, chunk.Length)) > 0; )
				foreach (byte b in chunk.Take(n))
				{
					lock (_received) _received.WriteByte(b);
					command.Append((char)b);
					string text = command.ToString();
					string reply = null;
					if (_model == "Zebra" && text.EndsWith("^XZ"))
					{
						Match write = Regex.Match(text, @"\^RFW,([AH])[^\^]*\^FD([^\^]*)\^FS");
						if (write.Success) Tag = Hex(write.Groups[1].Value, write.Groups[2].Value);
						if (text.Contains("^RFR") && text.Contains("^HV")) reply = Tag;
					}
					else if ((_model == "Brother" || _model == "D81R") && text.EndsWith("\x1b!?"))
					{
						reply = Statuses.Length > 0 ? Statuses.Substring(0, 1) : "\0";
						if (Statuses.Length > 0) Statuses = Statuses.Substring(1);
					}
					else if (_model == "Brother" && text.EndsWith("\r\n"))
					{
						Match write = Regex.Match(text, "^RFID WRITE,0,([AH]),0,\\d+,EPC,\"(.*)\"");
						if (write.Success) Tag = Hex(write.Groups[1].Value, write.Groups[2].Value);
						readPending |= text.StartsWith("RFID READ,");
						if (text.StartsWith("PRINT ") && readPending) { reply = "EPC" + Tag + "\r\n"; readPending = false; }
					}
					else if (_model == "D81R" && text.EndsWith("\r\n"))
					{
						Match write = Regex.Match(text, @"UHF WRITE H,1,\d+,E,\w{4}(\w*)");
						if (write.Success) Tag = write.Groups[1].Value;
						if (text.Contains("UHF QUERY")) reply = Tag;
					}
					else if (_model == "TELRIVIA" && text == "\x05")
						reply = "\x02" + "00A000000" + "\x03";
					else if (_model == "TELRIVIA" && text.StartsWith("\x02") && text.EndsWith("\x03"))
					{
						Match write = Regex.Match(text, "\x1bIP0e:h,epc:(\\w*);");
						if (write.Success) Tag = write.Groups[1].Value;
						reply = text.Contains("\x1bIP1") ? "\x02" + Tag + "\x03" : "\x06";
					}
					else if (_model != "Zebra")
						continue;
					if (_model != "Zebra" || reply != null || text.EndsWith("^XZ")) command.Clear();
					if (reply == null) continue;
					byte[] bytes = Encoding.ASCII.GetBytes(reply);
					stream.Write(bytes, 0, bytes.Length);
					stream.Flush();
				}
			}
			catch (IOException) { }
			catch (ObjectDisposedException) { }
		}

		static string Hex(string kind, string data)
		{
			return kind == "A" ? BitConverter.ToString(Encoding.ASCII.GetBytes(data)).Replace("-", "") : data;
		}

		public void Dispose()
		{
			_listener?.Stop();
		}
	}
}
