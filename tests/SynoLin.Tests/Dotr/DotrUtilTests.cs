using System;
using System.Linq;
using System.Threading;
using AlreLor.UHF_RFID.DOTR_WIN32;
using SerialStubs;
using Xunit;

namespace SynoLin.Tests.Dotr
{
	/// <summary>
	/// Part 001's jobs against a fake DOTR handheld on COM10. DOTR_Util receives through
	/// SerialPort.DataReceived, which stubs/serial's SerialEventPump raises under Mono.
	/// </summary>
	public class DotrUtilTests : IDisposable
	{
		readonly FakeDotr _device = new FakeDotr(10);
		readonly DOTR_Util _util = new DOTR_Util();
		readonly EventLog _events = new EventLog();

		public DotrUtilTests()
		{
			SerialEventPump.Start(_util);
		}

		public void Dispose()
		{
			_util.Disconnect();
			SerialEventPump.Stop();
			_device.Dispose();
		}

		void Connect()
		{
			Assert.True(_util.Connect("COM10"));
		}

		[Fact]
		public void ConnectQueriesPowerGoesOnlineAndDisconnects()
		{
			_util.Connected += p => _events.Add("connected " + p);
			_util.Disconnected += p => _events.Add("disconnected " + p);
			Connect();
			Assert.Equal(new[] { "s", "Time,0", "s", "Maxp", "s", "G,Txp", "s", "Online,6000" }, _device.Commands());
			Assert.Equal(new[] { "connected COM10" }, _events.Items());
			Assert.Equal(30, _util.GetMaxRadioPower());
			Assert.Equal(26, _util.GetRadioPower());
			Assert.True(_util.IsConnect("COM10"));

			Assert.False(_util.Connect("COM11"));                    // a second reader needs multi-reader mode
			Assert.False(new DOTR_Util(true).Connect("COM19"));      // no such port
			Assert.Equal(new[] { "COM10" }, _util.ConnectedPorts);

			Assert.True(_util.Disconnect());
			Assert.Equal("Bye", _device.Commands().Last());
			Assert.Equal("disconnected COM10", _events.Items().Last());
			Assert.False(_util.IsConnect());
			Assert.Equal(-1, _util.GetBatteryLevel());               // no reader left
		}

		[Fact]
		public void InventoryReportsEachTagOnceAndTheNextCommandGetsItsOwnReply()
		{
			DateTime before = DateTime.UtcNow;
			Connect();
			_util.InventoryEPC += (p, epc) => _events.Add(epc);
			_util.IsNoRepeat = true;
			_device.Answer = cmd =>
			{
				if (cmd == "Ireport,1,1")
					return "ok\r\n";
				if (cmd != "I,0,2,1000")
					return null;
				_device.Say("ok\r\n3000E2001234");                   // a line in two pieces
				Thread.Sleep(100);
				_device.Say("5678ABCD,t=1500,s=-52\r\n");
				Thread.Sleep(200);
				_device.Say("3000AAAA1A2B\r\n$time=10\r\n");
				Thread.Sleep(200);
				return "3000E20012345678ABCD,t=1700,s=-50\r\n";      // same tag again
			};
			Assert.True(_util.SetInventoryReportMode(true, true));
			Assert.True(_util.InventoryTag(false, enMaskFlag.SelectMask, 1000));
			Assert.True(Wait.Until(() => _device.Commands().Last() == "I,0,2,1000" && _events.Items().Length == 2));
			Thread.Sleep(500);

			string[] tags = _events.Items();
			Assert.Equal(2, tags.Length);
			Assert.Equal("3000AAAA", tags[1]);
			string[] first = tags[0].Split(',');
			Assert.Equal("3000E20012345678", first[0]);
			Assert.Equal("RSSI=-52", first[2]);
			long time = long.Parse(first[1].Substring("TIME=".Length));
			long epochBefore = (long)(before - new DateTime(1970, 1, 1)).TotalMilliseconds;
			Assert.InRange(time - 1500, epochBefore - 1000, epochBefore + 10000);
			Assert.True(_util.Stop());
		}

		[Fact]
		public void ReadAndWriteTagMemory()
		{
			Connect();
			_util.ReadTagData += (p, data, epc) => _events.Add("read " + data + " " + epc);
			_util.WriteTagData += (p, epc) => _events.Add("write " + epc);
			_device.Answer = cmd =>
				cmd == "R,2,3,4,0,1,0,500" ? "ok\r\nABCD0123,e=3000E2001A2B\r\n" :
				cmd == "W,2,3,4,BEEF0010,0,1,0,500" ? "ok\r\nok,e=3000E2001A2B\r\n" : null;
			var access = new TagAccessParameter { MemoryBank = enMemoryBank.USER, WordOffset = 4, WordCount = 2 };

			Assert.True(_util.ReadTag(access, true, enMaskFlag.None, 500));
			Assert.True(_util.WriteTag(access, "BEEF0010", true, enMaskFlag.None, 500));
			Assert.True(Wait.Until(() => _events.Items().Length == 2));
			Assert.Equal(new[] { "read ABCD0123 3000E200", "write 3000E200" }, _events.Items());

			int sent = _device.Commands().Length;
			Assert.False(_util.WriteTag(access, "", true, enMaskFlag.None, 500));
			Assert.False(_util.WriteTag(access, "BEEFXX10", true, enMaskFlag.None, 500));
			Assert.False(_util.WriteTag(access, "BEEF00", true, enMaskFlag.None, 500));
			Assert.False(_util.WriteTag(access, "BEEF", true, enMaskFlag.None, 500));
			Assert.False(_util.WriteTag(access, "BEEF00101", true, enMaskFlag.None, 500)); // odd length
			Assert.Equal(sent, _device.Commands().Length);
		}

		[Fact]
		public void UploadAndClearMemoryTags()
		{
			Connect();
			_util.UploadTagData += (p, data) => _events.Add(data);
			_device.Answer = cmd =>
				cmd == "Br.upl" ? "ok\r\n1:3000E2001A2B,c=1\r\n" +                     // no ",f=": dropped
					"2:3000E2001A2B,c=3,f=20240101120000,l=20240101120500\r\n" :
				cmd == "Br.clrlist" ? "ok\r\n" : null;
			Assert.True(_util.UploadMemoryTag());
			Assert.True(Wait.Until(() => _events.Items().Length >= 1));
			Thread.Sleep(300);
			Assert.Equal(new[] { "3000E200,COUNT=3" }, _events.Items());
			Assert.True(_util.ClearMemoryTag());
		}

		[Fact]
		public void RadioPowerChannelAndMask()
		{
			Connect();
			_device.Answer = cmd =>
				cmd == "G,Chs,0" ? "ok,1,3,7\r\n" :
				cmd.StartsWith("Txp,") || cmd.StartsWith("Chs,") || cmd.StartsWith("M,") ? "ok\r\n" : null;
			Assert.True(_util.SetRadioPower(5));
			Assert.Equal(25, _util.GetRadioPower());
			Assert.False(_util.SetRadioPower(11));
			Assert.DoesNotContain("Txp,-11", _device.Commands());

			Assert.True(_util.SetRadioChannel(enChannel.Ch08 | enChannel.Ch10));
			Assert.Equal(new[] { "Chs,2,1", "Chs,3,0", "Chs,4,1", "Chs,5,0", "Chs,6,0", "Chs,7,0", "Chs,8,0" },
				_device.Commands().Where(c => c.StartsWith("Chs,")));
			Assert.False(_util.SetRadioChannel(enChannel.None));
			Assert.Equal(enChannel.Ch08 | enChannel.Ch10 | enChannel.Ch14, _util.GetRadioChannel());

			Assert.True(_util.SetTagAccessMask(enMemoryBank.EPC, 32, 16, new byte[] { 0x12, 0xAB }));
			Assert.Equal("M,0,16,1,32,12AB,4,4", _device.Commands().Last());
		}

		[Fact]
		public void HandheldSettingsBatteryVersionAndTrigger()
		{
			Connect();
			_util.TriggerChanged += (p, pulled) => _events.Add(p + " " + pulled);
			_device.Answer = cmd =>
				cmd == "G,Br.vol" ? "ok,2\r\n" :
				cmd == "G,Br.autooff" ? "ok,300\r\n" :
				cmd == "Br.batt" ? "ok,80\r\n" :
				cmd == "Ver" ? "ok,ver=1.23\r\n" :
				cmd == "Br.vol,1,1" || cmd == "Br.autooff,300,0" ? "ok\r\n" : null;
			Assert.True(_util.SetBuzzerVolume(enBuzzerVolume.Low, true));
			Assert.False(_util.SetBuzzerVolume(enBuzzerVolume.Unknown, true));
			Assert.Equal(enBuzzerVolume.High, _util.GetBuzzerVolume());
			Assert.True(_util.SetPowerOffDelay(300, false));
			Assert.False(_util.SetPowerOffDelay(7201, false));
			Assert.Equal(300, _util.GetPowerOffDelay());
			Assert.Equal(80, _util.GetBatteryLevel());
			Assert.Equal("1.23", _util.GetFirmwareVersion());
			Assert.True(_util.SetDefaultParameter());
			Assert.Equal(new[] { "s", "Default", "Online,6000" }, _device.Commands().Skip(_device.Commands().Length - 3));

			_device.Say("$trigger=1\r\n$trigger=0\r\n");
			Assert.True(Wait.Until(() => _events.Items().Length == 2));
			Assert.Contains("COM10 True", _events.Items());
			Assert.Contains("COM10 False", _events.Items());
		}

		[Fact]
		public void ReplyTimerAbortsASilentCommandAndReleasesNoLaterOne()
		{
			Connect();
			Assert.Equal(-1, _util.GetBatteryLevel());               // "Br.batt" gets no answer: aborted after 3 s
			Assert.True(_util.Stop());
			Thread.Sleep(3500);                                       // longer than the reply timer
			Assert.True(_util.Stop());
		}
	}
}
