using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>
	/// A fake Wi-Fi handheld on 127.0.0.1: it accepts the program's connection on TCP 7722 (the
	/// port HandyClass connects to), keeps what the program writes and sends the lines a test
	/// gives it. With a UDP port it also answers the program's "ZENNOLIO" discovery broadcast
	/// with its device name, as a handheld does.
	/// </summary>
	sealed class FakeWifiHandheld : IDisposable
	{
		readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 7722);
		readonly List<byte> _got = new List<byte>();
		UdpClient _udp;
		volatile TcpClient _client;

		public FakeWifiHandheld()
		{
			_listener.Start();
			new Thread(Serve) { IsBackground = true }.Start();
		}

		void Serve()
		{
			try
			{
				_client = _listener.AcceptTcpClient();
				byte[] buffer = new byte[4096];
				for (int c; (c = _client.GetStream().Read(buffer, 0, buffer.Length)) > 0;)
					lock (_got)
						for (int i = 0; i < c; i++)
							_got.Add(buffer[i]);
			}
			catch (Exception) { } // closed by Dispose
		}

		/// <summary>Answers "ZENNOLIO" broadcasts on broadcastPort with name, sent to listenPort.</summary>
		public void AnswerDiscovery(int broadcastPort, int listenPort, string name)
		{
			_udp = new UdpClient();
			_udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
			_udp.Client.Bind(new IPEndPoint(IPAddress.Any, broadcastPort)); // shared with the program's sender
			new Thread(() =>
			{
				try
				{
					var from = new IPEndPoint(IPAddress.Any, 0);
					while (Encoding.UTF8.GetString(_udp.Receive(ref from)) != "ZENNOLIO") { }
					byte[] reply = Encoding.UTF8.GetBytes(name);
					using (var answer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
						answer.Send(reply, reply.Length, new IPEndPoint(IPAddress.Loopback, listenPort));
				}
				catch (Exception) { } // closed by Dispose
			}) { IsBackground = true }.Start();
		}

		public bool Accepted => _client != null;

		public string Text
		{
			get { lock (_got) return Encoding.GetEncoding(932).GetString(_got.ToArray()); }
		}

		public void SendLine(string line)
		{
			byte[] data = Encoding.UTF8.GetBytes(line + "\n");
			_client.GetStream().Write(data, 0, data.Length);
		}

		public bool WaitText(string text, int milliseconds = 8000) => Wait.Until(() => Text.Contains(text), milliseconds);

		/// <summary>Closes the connection, as a handheld that goes out of range.</summary>
		public void Hang() => _client?.Close();

		public void Dispose()
		{
			_client?.Close();
			_listener.Stop();
			_udp?.Close();
		}
	}
}
