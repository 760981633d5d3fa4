using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>
	/// A fake V780 on 127.0.0.1:502, the port that the class names. Frames both ways are
	/// 00 00 00 00, a big-endian length of the payload plus one, FF and the payload. It answers
	/// the ping 03 D0 with 03 00, the setup 10 C1 with 10 00, and each inventory 64 after 100 ms
	/// with a 64 reply that holds <see cref="Tags"/> (12-byte EPCs, PC 30 00) in 68-byte records
	/// from byte 14, their count at byte 11. Port 502 is below 1024: the tests run as root (or
	/// with net.ipv4.ip_unprivileged_port_start at 502 or lower).
	/// </summary>
	sealed class FakeV780 : IDisposable
	{
		readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 502);
		readonly List<string> _commands = new List<string>();
		volatile Socket _client;
		public volatile byte[][] Tags = new byte[0][];
		/// <summary>While set, nothing is answered. Accepted counts the connections taken.</summary>
		public volatile bool Silent;
		public int Accepted;

		public FakeV780()
		{
			_listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
			// Another test run on this machine may hold the port for a while.
			for (int waited = 0; ; waited += 500)
				try
				{
					_listener.Start();
					break;
				}
				catch (SocketException) when (waited < 60000)
				{
					Thread.Sleep(500);
				}
			new Thread(Accept) { IsBackground = true }.Start();
		}

		/// <summary>The payloads received, as hex.</summary>
		public string[] Commands()
		{
			lock (_commands)
				return _commands.ToArray();
		}

		public int Count(string payload)
		{
			return Commands().Count(c => c == payload);
		}

		/// <summary>Sends a frame with this payload on the newest connection.</summary>
		public void Send(params byte[] payload)
		{
			byte[] frame = new byte[] { 0, 0, 0, 0, (byte)((payload.Length + 1) >> 8), (byte)(payload.Length + 1), 0xFF }.Concat(payload).ToArray();
			try
			{
				_client.Send(frame);
			}
			catch (Exception e) when (e is SocketException || e is ObjectDisposedException) { }
		}

		/// <summary>Closes the newest connection, as a reader that goes away.</summary>
		public void Drop()
		{
			_client.Close();
		}

		void Accept()
		{
			try
			{
				while (true)
				{
					Socket client = _listener.AcceptSocket();
					_client = client;
					Interlocked.Increment(ref Accepted);
					new Thread(() => Serve(client)) { IsBackground = true }.Start();
				}
			}
			catch (Exception e) when (e is SocketException || e is ObjectDisposedException) { }
		}

		void Serve(Socket client)
		{
			try
			{
				using (var stream = new NetworkStream(client, true))
				{
					var header = new byte[7];
					while (Read(stream, header))
					{
						var payload = new byte[header[4] * 256 + header[5] - 1];
						if (!Read(stream, payload))
							break;
						lock (_commands)
							_commands.Add(BitConverter.ToString(payload).Replace('-', ' '));
						if (client != _client || Silent)
							continue;
						if (payload[0] == 0x03 && payload[1] == 0xD0)
							Send(0x03, 0x00);
						else if (payload[0] == 0x10)
							Send(0x10, 0x00);
						else if (payload[0] == 0x64)
						{
							Thread.Sleep(100);
							byte[][] tags = Tags;
							var reply = new byte[7 + 68 * tags.Length];
							reply[0] = 0x64;
							reply[4] = (byte)tags.Length;
							for (int i = 0; i < tags.Length; i++)
							{
								reply[7 + 68 * i] = 0x30;
								tags[i].CopyTo(reply, 9 + 68 * i);
							}
							Send(reply);
						}
					}
				}
			}
			catch (Exception e) when (e is IOException || e is ObjectDisposedException || e is SocketException) { }
		}

		static bool Read(Stream stream, byte[] buffer)
		{
			for (int got = 0, n; got < buffer.Length; got += n)
				if ((n = stream.Read(buffer, got, buffer.Length - got)) == 0)
					return false;
			return true;
		}

		public void Dispose()
		{
			_listener.Stop();
			_client?.Close();
		}
	}
}
