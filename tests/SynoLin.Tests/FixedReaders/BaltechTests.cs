using System.Linq;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>BALTECH's handshake, card search and tag rules against a fake reader on COM40.</summary>
	public class BaltechTests : SerialReaderTest<BALTECH>
	{
		static volatile bool _card;

		public BaltechTests() : base(Fakes.Baltech(40, () => _card, refuseFirstInfo: true), new BALTECH())
		{
			_card = false;
		}

		[Fact]
		public void HandshakeRestartsOnABadInfoReplyThenACardIsReportedOncePerPresence()
		{
			_reader.Start(40, true, false);
			Assert.True(_events.WaitFor("connected"));
			Assert.Equal(new[] { "0C 00 00 00 00", "0C 00 08 03 00 03 F0 00", "0C 00 00 00 00", "0C 00 08 03 00 03 F0 00", "0C 00 04 00 00", "0C 00 05 00 00" },
				_device.Hex());

			_card = true;
			Assert.True(_events.WaitFor("tag 44332211"));
			Thread.Sleep(1500);
			Assert.Single(_events.Tags());
			Assert.Contains("0C 01 00 04 00 FF FC 01 00", _device.Hex()); // ISO 15693 only: F8 | 04

			_card = false;
			Thread.Sleep(4000);
			_card = true;
			Assert.True(_events.WaitFor("tag 44332211", 2));

			_reader.Stop();
			Assert.Equal("disconnected", _events.All().Last());
		}

		[Fact]
		public void ACardIdReplyShorterThanItsLengthIsSkippedAndPollingGoesOn()
		{
			var answer = _device.Answer;
			int idReplies = 0;
			_device.Answer = m => m[1] == 0x01 && m[2] == 0x01 && idReplies++ == 0
				? new byte[] { 0x0C, 1, 1, 12, 0, 0x11, 0x22, 0x33, 0x44 }   // length 12, 4 ID bytes
				: answer(m);
			_card = true;
			_reader.Start(40, true, false);
			Assert.True(_events.WaitFor("tag 44332211"));
			Assert.Equal(new[] { "tag 44332211" }, _events.Tags());
		}

		[Fact]
		public void ACardSearchLeftUnansweredIsSentAgain()
		{
			var answer = _device.Answer;
			int searches = 0;
			_device.Answer = m => m[1] == 0x01 && m[2] == 0x00 && searches++ == 0 ? null : answer(m);
			_card = true;
			_reader.Start(40, true, false);
			Assert.True(_events.WaitFor("tag 44332211"));
		}
	}
}
