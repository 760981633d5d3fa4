using System.Linq;
using Xunit;

namespace SynoLin.Tests.FixedReaders
{
	/// <summary>MR11A7 against a fake reader on COM45 that sends a CRLF line per tag.</summary>
	public class MR11A7Tests : SerialReaderTest<MR11A7>
	{
		public MR11A7Tests() : base(new FakeSerialReader(45, FakeSerialReader.Lines((byte)'\n')), new MR11A7())
		{
		}

		[Fact]
		public void ReportsTheLastFieldOfEveryLineRepeatsIncluded()
		{
			_reader.Start(45);
			Assert.True(_events.WaitFor("connected"));
			_device.Say("1,2,E2801160\r\n1,2,E2801160\r\nE2801161\r\n");
			Assert.True(_events.WaitFor("tag E2801161"));
			Assert.Equal(new[] { "tag E2801160", "tag E2801160", "tag E2801161" }, _events.Tags());
			_reader.Stop();
			Assert.Equal("disconnected", _events.All().Last());
		}
	}
}
