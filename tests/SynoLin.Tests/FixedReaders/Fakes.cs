using System;
using System.Linq;
using System.Threading;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>
	/// The fake fixed readers on COM&lt;n&gt;, each answering its class's protocol as the class
	/// writes it, and the tags they present.
	/// </summary>
	static class Fakes
	{
		/// <summary>
		/// BALTECH: unframed requests (0C, two command bytes, a length at [3], a byte, [3] more
		/// bytes). The information request is accepted by [5] = 03 (refused once when asked); the
		/// card search finds a card (6 bytes starting 0C) while <paramref name="card"/> holds; the
		/// card ID is 11 22 33 44 from [5].
		/// </summary>
		public static FakeSerialReader Baltech(int n, Func<bool> card, bool refuseFirstInfo = false)
		{
			var device = new FakeSerialReader(n, b => b.Count < 5 ? 0 : 5 + b[3]);
			int infoRequests = refuseFirstInfo ? 0 : 1;
			device.Answer = m =>
				m[1] == 0x00 && m[2] == 0x08 ? (Interlocked.Increment(ref infoRequests) == 1 ? new byte[] { 0x0C, 0, 0, 0, 0, 0 } : new byte[] { 0x0C, 0, 0, 3, 0, 3, 0xF0, 0 }) :
				m[1] == 0x01 && m[2] == 0x00 ? (card() ? new byte[] { 0x0C, 1, 0, 1, 0, 0 } : new byte[] { 0x0C, 1, 0, 0, 0 }) :
				m[1] == 0x01 && m[2] == 0x01 ? new byte[] { 0x0C, 1, 1, 4, 0, 0x11, 0x22, 0x33, 0x44 } :
				new byte[] { 0x0C, 0, 0, 0, 0, 0 };
			return device;
		}

		/// <summary>Atid2 (CRLF lines): ~rv → ~Rv0000 version, ~wp → ~Wp, ~wk/~wb → ~Wb.</summary>
		public static FakeSerialReader Atid2(int n)
		{
			var device = new FakeSerialReader(n, FakeSerialReader.Lines((byte)'\n'));
			device.AnswerLines(line =>
				line == "~rv" ? "~Rv00001l\r\n" :
				line.StartsWith("~wp") ? "~Wp\r\n" :
				line.StartsWith("~wk") || line.StartsWith("~wb") ? "~Wb\r\n" : null);
			return device;
		}

		/// <summary>UR30 (CR lines): ID → ID.…; RFUU…, RFUPS,… and RFURF,… are echoed with ",OK".</summary>
		public static FakeSerialReader UR30(int n)
		{
			var device = new FakeSerialReader(n, FakeSerialReader.Lines((byte)'\r'));
			device.AnswerLines(line =>
				line == "ID" ? "ID.UR30\r" :
				line.StartsWith("RFUU") || line.StartsWith("RFUPS,") || line.StartsWith("RFURF,") ? line + ",OK\r" : null);
			return device;
		}

		/// <summary>
		/// TAKAYA (02 00 cmd len data 03 sum 0D): 4F and 55/33 are answered 30 with the command's
		/// first byte; 55/43 with 43 and six bytes A1..A6 at frame bytes 9..14.
		/// </summary>
		public static FakeSerialReader Takaya(int n)
		{
			var device = new FakeSerialReader(n, b => b.Count < 4 ? 0 : b[3] + 7);
			device.Answer = m =>
				m[2] == 0x4F || m[2] == 0x55 && m[4] == 0x33 ? FakeSerialReader.Frame(0x30, m[4]) :
				m[2] == 0x55 && m[4] == 0x43 ? FakeSerialReader.Frame(0x30, 0x43, 1, 2, 0, 0, 0xA1, 0xA2, 0xA3, 0xA4, 0xA5, 0xA6) : null;
			return device;
		}

		/// <summary>A TAKAYA tag sighting: 6C, 09, RSSI -20.0, ID E2 00 12 34.</summary>
		public static readonly byte[] TakayaTag = FakeSerialReader.Frame(0x6C, 0x09, 0xFF, 0x38, 0, 6, 0, 0, 0xE2, 0x00, 0x12, 0x34);

		/// <summary>TR3 (02 00 payload 03 sum 0D): the <paramref name="answered"/>th open command and those after it get the 7-byte reply.</summary>
		public static FakeSerialReader TR3(int n, int answered = 1)
		{
			var device = new FakeSerialReader(n, b => b.Count < 4 ? 0 : b[3] + 7);
			int opens = 0;
			device.Answer = m => m[2] == 0x4E && Interlocked.Increment(ref opens) >= answered ? FakeSerialReader.Frame(0x30) : null;
			return device;
		}

		/// <summary>A TR3 tag frame: 64 08 and 8 bytes 11..88.</summary>
		public static readonly byte[] TR3Tag = FakeSerialReader.Frame(0x64, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88);

		/// <summary>ASI4300 (02 00 payload 03 sum 0D): the open command (4E) gets the 7-byte 30 00 reply, every status poll (78) the same 9 bytes 30 02 F0 00.</summary>
		public static FakeSerialReader ASI4300(int n)
		{
			var device = new FakeSerialReader(n, b => b.Count < 4 ? 0 : b[3] + 7);
			device.Answer = m =>
				m[2] == 0x4E ? new byte[] { 0x02, 0x00, 0x30, 0x00, 0x03, 0x35, 0x0D } :
				m[2] == 0x78 ? new byte[] { 0x02, 0x00, 0x30, 0x02, 0xF0, 0x00, 0x03, 0x00, 0x0D } : null;
			return device;
		}

		/// <summary>The status polls (78) an ASI4300 fake has had.</summary>
		public static int Polls(FakeSerialReader asi4300)
		{
			return asi4300.Messages().Count(m => m[2] == 0x78);
		}

		/// <summary>MASPRO: BB frames of 5 + length (bytes 3-4) + 3 bytes; it answers nothing.</summary>
		public static FakeSerialReader Maspro(int n)
		{
			return new FakeSerialReader(n, b => b.Count < 5 ? 0 : 5 + b[3] * 256 + b[4] + 3);
		}

		/// <summary>A MASPRO tag frame: BB 02 22, length 6, PC 30 00, EPC E2 00 12 34, 7E and two check bytes.</summary>
		public static readonly byte[] MasproTag = { 0xBB, 0x02, 0x22, 0x00, 0x06, 0x30, 0x00, 0xE2, 0x00, 0x12, 0x34, 0x7E, 0x5A, 0x5A };
	}
}
