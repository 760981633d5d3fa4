using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace SynoLin.Tests.SdkReaders
{
	/// <summary>
	/// The rules the SDK readers apply to what their SDK stand-in gives them: the power setting each
	/// hands the SDK, and the repeat filter (a tag is reported once while it stays in the field, and
	/// again when it comes back after some seconds away).
	/// </summary>
	public class SdkReaderRuleTests : IDisposable
	{
		const string Epc = "E28011606000020849AB0C3D";
		readonly string _file = Path.GetTempFileName();
		readonly EventLog _tags = new EventLog();
		string _variable;
		HandyClass _reader;

		static object F(object owner, string name)
		{
			return owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(owner);
		}

		public static IEnumerable<object[]> Readers()
		{
			// reader, how the workbook starts it, its stand-in's variable, the power the SDK holds, what the setting gives
			yield return new object[] { "ALRReader", (Action<HandyClass>)(r => ((ALRReader)r).Start("127.0.0.1", 3)), "SYNOLIN_TAGS_ALIEN", null, null };
			yield return new object[] { "Revolution", (Action<HandyClass>)(r => ((Revolution)r).Start("127.0.0.1", 4, 0, 0, 0, 4, true, false, false, false)), "SYNOLIN_TAGS_OCTANE",
				(Func<HandyClass, object>)(r => ((Impinj.OctaneSdk.Settings)F(F(r, "_reader"), "_settings")).Antennas.TxPowerInDbm), 28.0 };
			yield return new object[] { "ATM2000", (Action<HandyClass>)(r => ((ATM2000)r).Start(3, 3)), "SYNOLIN_TAGS_ATM2000",
				(Func<HandyClass, object>)(r => ((ATM2000LibNet.Types.AntennaState[])F(F(r, "_reader"), "_antennas"))[1].RfPower), 270 };
			yield return new object[] { "A312", (Action<HandyClass>)(r => ((A312)r).Start("127.0.0.1", 5)), "SYNOLIN_TAGS_APULSETECH",
				(Func<HandyClass, object>)(r => ((Apulsetech.Rfid.Types.AntParamInfo)F(F(r, "_a312"), "_antParam")).AntParam4.Power), 25 };
			// RED4 and NordicNur take the power setting as their port argument.
			yield return new object[] { "RED4", (Action<HandyClass>)(r => r.Start(20)), "SYNOLIN_TAGS_PHYCHIPS",
				(Func<HandyClass, object>)(r => ((byte[])F(r, "_SetPower"))[6]), (byte)240 };
			yield return new object[] { "NordicNur", (Action<HandyClass>)(r => r.Start(2)), "SYNOLIN_TAGS_NURAPI",
				(Func<HandyClass, object>)(r => ((NurApiDotNet.NurApi)F(r, "hNur")).TxLevel), 2 };
		}

		[Theory]
		[MemberData(nameof(Readers))]
		public void Reader_HandsOnItsPowerAndReportsATagOncePerStayInTheField(string type, Action<HandyClass> start, string variable, Func<HandyClass, object> power, object expected)
		{
			File.WriteAllText(_file, Epc);
			Environment.SetEnvironmentVariable(_variable = variable, _file);
			_reader = (HandyClass)Activator.CreateInstance(typeof(HandyClass).Assembly.GetType("SynoLin." + type));
			_reader.FindTag += (s, e) => _tags.Add(e.TagID);
			start(_reader);

			Assert.True(Wait.Until(() => _tags.Items().Contains(Epc), 10000));
			if (power != null)
				Assert.Equal(expected, power(_reader));
			Thread.Sleep(4000);                                   // stays in the field
			Assert.Equal(1, _tags.Items().Count(t => t == Epc));

			File.WriteAllText(_file, "");
			Thread.Sleep(5000);                                   // out of the field
			File.WriteAllText(_file, Epc);
			Assert.True(Wait.Until(() => _tags.Items().Count(t => t == Epc) == 2, 10000));
		}

		public void Dispose()
		{
			_reader?.Stop();
			Environment.SetEnvironmentVariable(_variable, null);
			File.Delete(_file);
		}
	}
}
