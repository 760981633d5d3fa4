using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SynoLin.Tests.Handhelds
{
	/// <summary>
	/// Fake Wi-Fi handhelds on 127.0.0.1: each connection the program opens to TCP 7722 (the port
	/// HandyClass connects to) is one handheld's <see cref="Link"/>. With UDP ports it also
	/// answers the program's "ZENNOLIO" discovery broadcast with a device name, as a handheld does.
	/// </summary>
	sealed class FakeWifiHandheld : IDisposable
	{
		readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 7722);
		readonly List<Link> _links = new List<Link>();
		UdpClient _udp;

		public FakeWifiHandheld()
		{
			_listener.Start();
			new Thread(() =>
			{
				try
				{
					for (;;)
					{
						var link = new Link(_listener.AcceptTcpClient());
						lock (_links)
							_links.Add(link);
					}
				}
				catch (Exception) { } // closed by Dispose
			}) { IsBackground = true }.Start();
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

		public Link[] Links
		{
			get { lock (_links) return _links.ToArray(); }
		}

		public bool WaitLinks(int count, int milliseconds = 15000) => Wait.Until(() => Links.Length >= count, milliseconds);

		public void Dispose()
		{
			foreach (Link link in Links)
				link.Hang();
			_listener.Stop();
			_udp?.Close();
		}

		/// <summary>One handheld's connection: what the program wrote to it, and lines sent back.</summary>
		public sealed class Link
		{
			readonly TcpClient _client;
			readonly List<byte> _got = new List<byte>();

			public Link(TcpClient client)
			{
				_client = client;
				new Thread(() =>
				{
					byte[] buffer = new byte[4096];
					try
					{
						for (int c; (c = _client.GetStream().Read(buffer, 0, buffer.Length)) > 0;)
							lock (_got)
								_got.AddRange(buffer.Take(c));
					}
					catch (Exception) { } // closed by Hang
				}) { IsBackground = true }.Start();
			}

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
			public void Hang() => _client.Close();
		}
	}
}
