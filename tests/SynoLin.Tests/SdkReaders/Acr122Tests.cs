/*
 * Runs the ACR122 reader against a pcscd holding one vpcd reader and a virtual Ultralight card,
 * and logs "connected" and each reported tag ID in order. Each test builds its own Pcsc, reader
 * and log. Dispose stops the reader before it shuts pcscd down.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.SdkReaders
{
	/// <summary>ACR122's rules on what the PC/SC reader gives it: the HMAC option, the repeat filter, NDEF framing.</summary>
	public class Acr122Tests : IDisposable
	{
		static readonly byte[] Uid = { 0x04, 0xA1, 0xB2, 0xC3, 0xD4, 0xE5, 0x80 };
		readonly Pcsc _pcsc = new Pcsc("ACS ACR122U");
		readonly ACR122 _reader = new ACR122("ACR122");
		readonly EventLog _events = new EventLog();

		public Acr122Tests()
		{
			_reader.Connected += (s, e) => _events.Add("connected");
			_reader.FindTag += (s, e) => _events.Add(e.TagID);
		}

		public void Dispose()
		{
			_reader.Stop();
			_pcsc.Dispose();
		}

		VirtualCard Card()
		{
			return new VirtualCard(_pcsc.Port, Uid);
		}

		[Fact]
		public void HashOptionReportsTheKeyedMd5OfTheUidOncePerCardPresence()
		{
			// The expected ID is the HMAC-MD5 of the UID, keyed with ASCII "k3y", written as
			// uppercase hex with no dashes.
			string hash = BitConverter.ToString(new HMACMD5(Encoding.ASCII.GetBytes("k3y")).ComputeHash(Uid)).Replace("-", "");
			var card = Card();
			_reader.Start(true, "k3y");
			Assert.True(Wait.Until(() => _events.Items().Contains(hash)), string.Join(",", _events.Items()));
			Thread.Sleep(2500);                                   // the card stays: no repeat
			Assert.Equal(new[] { "connected", hash }, _events.Items());

			card.Dispose();
			Thread.Sleep(2500);                                   // gone longer than 2 s
			// A card with the same UID, put back after the pause, must report the hash a second
			// time.
			using (Card())
				Assert.True(Wait.Until(() => _events.Items().Count(e => e == hash) == 2, 8000), string.Join(",", _events.Items()));
		}

		[Fact]
		public void WriteNdefFramesAUriRecordAndLocksOnRequest()
		{
			using (var card = Card())
			{
				_reader.Start(false, "");
				// Two events, "connected" and the UID, show that the card was read before the
				// write.
				Assert.True(Wait.Until(() => _events.Items().Length == 2), string.Join(",", _events.Items()));

				_reader.WriteNDEF("ab.jp/x", true);
				// Page 4 (offset 16) holds NDEF TLV 03 with length 12, a short URI record header
				// D1 01 08 55, prefix code 0, the seven characters and the terminator FE.
				byte[] expected = { 0x03, 12, 0xD1, 0x01, 8, 0x55, 0x00, (byte)'a', (byte)'b', (byte)'.', (byte)'j', (byte)'p', (byte)'/', (byte)'x', 0xFE, 0 };
				Assert.Equal(expected, card.Memory.Skip(16).Take(16));
				Assert.Equal(new byte[] { 0xE1, 0x10, 0x06, 0x0F }, card.Memory.Skip(12).Take(4));   // capability container, read-only
				Assert.Equal(new byte[] { 0xF8, 0xFF }, card.Memory.Skip(10).Take(2));                // lock bytes

				// The virtual card takes any write below page 16, so this throw and the unchanged
				// page 4 come from ACR122 refusing the locked tag.
				Assert.ThrowsAny<Exception>(() => _reader.WriteNDEF("ab.jp/y", false));
				Assert.Equal(expected, card.Memory.Skip(16).Take(16));
			}
		}
	}
}
