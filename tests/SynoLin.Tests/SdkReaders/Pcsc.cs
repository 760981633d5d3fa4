using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.SdkReaders
{
	/// <summary>
	/// PC/SC for the tests: Debian's pcscd (packages pcscd, vsmartcard-vpcd; .ci/run installs them)
	/// run in the foreground with its own reader.conf directory, holding one vsmartcard vpcd reader
	/// of the name given (pcscd adds " 00 00"; vpcd serves one reader name per pcscd); vpcd waits for its card on a TCP port that
	/// <see cref="VirtualCard"/> connects to. Needs root (pcscd's socket is /run/pcscd/pcscd.comm).
	/// </summary>
	public sealed class Pcsc : IDisposable
	{
		readonly Process _pcscd;
		readonly string _dir = Path.Combine(Path.GetTempPath(), "synolin-pcsc-" + Guid.NewGuid().ToString("N"));
		/// <summary>The TCP port on which the reader waits for its card.</summary>
		public readonly int Port = FreePort();

		public Pcsc(string reader)
		{
			Directory.CreateDirectory(_dir);
			File.WriteAllText(Path.Combine(_dir, "vpcd"), string.Format("FRIENDLYNAME \"{0}\"\nDEVICENAME /dev/null:0x{1:X}\nLIBPATH /usr/lib/pcsc/drivers/serial/libifdvpcd.so\nCHANNELID 0x{1:X}\n", reader, Port));
			File.Delete("/run/pcscd/pcscd.comm");
			_pcscd = Process.Start(new ProcessStartInfo("pcscd", "-f -c " + _dir) { UseShellExecute = false, RedirectStandardOutput = true });
			_pcscd.BeginOutputReadLine();
			
			Assert.True(Wait.Until(() => File.Exists("/run/pcscd/pcscd.comm")), "pcscd did not start");
		}

		static int FreePort()
		{
			// vpcd listens on the port and the next one (its second slot): both must be free.
			for (int tries = 0; ; tries++)
			{
				var listener = new TcpListener(IPAddress.Loopback, 0);
				listener.Start();
				int port = ((IPEndPoint)listener.LocalEndpoint).Port;
				listener.Stop();
				try { var next = new TcpListener(IPAddress.Any, port + 1); next.Start(); next.Stop(); return port; }
				catch (SocketException) when (tries < 20) { }
			}
		}

		public void Dispose()
		{
			try { Process.Start("kill", _pcscd.Id.ToString()).WaitForExit(); _pcscd.WaitForExit(5000); }
			catch (InvalidOperationException) { }
			Directory.Delete(_dir, true);
		}
	}

	/// <summary>
	/// A contactless card on a vpcd reader, answering as the ACR122 reader's firmware does for a
	/// MIFARE Ultralight (a type 2 tag): FF CA 00 00 00 gives the UID, FF B0 00 p n reads n bytes from
	/// page p, FF D6 00 p 04 d0..d3 writes page p. vpcd's messages carry a 2-byte big-endian length;
	/// a 1-byte message is a control (0 off, 1 on, 2 reset, 4 ask for the ATR). Dispose takes the card
	/// off the reader.
	/// </summary>
	public sealed class VirtualCard : IDisposable
	{
		// The ATR the reader builds for an Ultralight (PC/SC part 3: standard 03, card name 00 03).
		static readonly byte[] Atr = { 0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00, 0x00, 0x03, 0x06, 0x03, 0x00, 0x03, 0x00, 0x00, 0x00, 0x00, 0x68 };

		TcpClient _client;
		readonly byte[] _uid;
		public readonly byte[] Memory = new byte[64];

		public VirtualCard(int port, byte[] uid)
		{
			_uid = uid;
			for (int tries = 0; _client == null; tries++)
				try { _client = new TcpClient("127.0.0.1", port); }
				catch (SocketException) when (tries < 100) { Thread.Sleep(50); }
			new Thread(Serve) { IsBackground = true }.Start();
		}

		void Serve()
		{
			try
			{
				NetworkStream stream = _client.GetStream();
				byte[] message;
				while ((message = Read(stream, 2)) != null && (message = Read(stream, message[0] << 8 | message[1])) != null)
				{
					byte[] answer = message.Length == 1 ? (message[0] == 4 ? Atr : null) : Answer(message);
					if (answer == null) continue;
					stream.Write(new[] { (byte)(answer.Length >> 8), (byte)answer.Length }, 0, 2);
					stream.Write(answer, 0, answer.Length);
				}
			}
			catch (IOException) { }
			catch (ObjectDisposedException) { }
			catch (InvalidOperationException) { }
		}

		byte[] Answer(byte[] apdu)
		{
			var answer = new List<byte>();
			int page = apdu[3];
			if (apdu[0] == 0xFF && apdu[1] == 0xCA)
				answer.AddRange(_uid);
			else if (apdu[0] == 0xFF && apdu[1] == 0xB0 && page * 4 + apdu[4] <= Memory.Length)
				for (int i = 0; i < apdu[4]; i++) answer.Add(Memory[page * 4 + i]);
			else if (apdu[0] == 0xFF && apdu[1] == 0xD6 && apdu[4] == 4 && page < 16)
				Array.Copy(apdu, 5, Memory, page * 4, 4);
			else
				return new byte[] { 0x6A, 0x81 };
			answer.Add(0x90);
			answer.Add(0x00);
			return answer.ToArray();
		}

		static byte[] Read(Stream stream, int count)
		{
			var bytes = new byte[count];
			for (int at = 0, n; at < count; at += n)
				if ((n = stream.Read(bytes, at, count - at)) <= 0) return null;
			return bytes;
		}

		public void Dispose()
		{
			_client.Close();
		}
	}
}
