/*
 * Starts and stops the workbook's tag readers, each gated by a boolean setting read through
 * _clientUtil with the Settings.Default value as fallback. StartReaders and StopReaders handle one
 * group of readers, and StartGateReaders and StopGateReaders handle a second group along with UR30
 * and V780 polling. The ACS, TOKIN and FeliCa readers are the only ones created and disposed here:
 * each is built on first start, wired to one shared set of handlers, and reset to null on stop.
 * Every other reader is used through an existing field and is only started or stopped. Two helpers
 * follow: a hex-string check and a converter that writes a string's UTF-8 bytes as
 * underscore-separated hex.
 */
using System;
using System.Security.Permissions;
using System.Text;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using SynoLin.Properties;

namespace SynoLin
{
	[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
	public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
	{
		/// <summary>
		/// 読取り開始
		/// </summary>
		private void StartReaders()
		{
			// ACS
			if (_clientUtil.GetBoolValue("ACS", Settings.Default.ACS))
			{
				// Created once only. The null check keeps repeated starts from adding the same
				// handlers again, and StopReaders resets the field to null so the next start
				// builds a fresh instance.
				if (_acr122 == null)
				{
					// The same ACR122 type serves ACS here and FeliCa below, and the two differ
					// only in the name string passed to the constructor.
					_acr122 = new ACR122("ACR122");
					// All three lazily created readers feed the same Connected, Disconnected and
					// FindTag handlers, so these handlers receive events from whichever of them is
					// enabled.
					_acr122.Connected += DorlatixHandy_Connected;
					_acr122.Disconnected += DorlatixHandy_Disconnected;
					_acr122.FindTag += DorlatixHandy_FindTag;
				}

				// Start runs on every call, even when the instance already existed, and the hash
				// flag and key are read fresh each time.
				_acr122.Start(
					_clientUtil.GetBoolValue("ACSHash", Settings.Default.ACSHash),
					_clientUtil.GetStrValue("ACSHashKey", Settings.Default.ACSHashKey)
				);
			}
			// TOKIN
			if (_clientUtil.GetBoolValue("TOKIN", Settings.Default.TOKIN))
			{
				// Follows the same create-once pattern as ACS, but this Start takes no settings.
				if (_tokin == null)
				{
					_tokin = new ICT3153();
					_tokin.Connected += DorlatixHandy_Connected;
					_tokin.Disconnected += DorlatixHandy_Disconnected;
					_tokin.FindTag += DorlatixHandy_FindTag;
				}

				_tokin.Start();
			}
			// FeliCa
			if (_clientUtil.GetBoolValue("FeliCa", Settings.Default.FeliCa))
			{
				if (_felica == null)
				{
					_felica = new ACR122("PaSoRi");
					_felica.Connected += DorlatixHandy_Connected;
					_felica.Disconnected += DorlatixHandy_Disconnected;
					_felica.FindTag += DorlatixHandy_FindTag;
				}

				_felica.Start(
					_clientUtil.GetBoolValue("FeliCaHash", Settings.Default.FeliCaHash),
					_clientUtil.GetStrValue("FeliCaHashKey", Settings.Default.FeliCaHashKey)
				);
			}
			// AT870
			if (_clientUtil.GetBoolValue("AT870", Settings.Default.AT870))
			{
				// IsWifi and WifiIPAddress are reassigned from settings before each Start, which
				// receives only the port. The field is used without a null check, so it must
				// already exist whenever the AT870 flag is on. Morphic, DENSO and Android repeat
				// this pattern.
				_at870.IsWifi = _clientUtil.GetBoolValue("AT870Wifi", Settings.Default.AT870Wifi);
				_at870.WifiIPAddress = _clientUtil.GetStrValue("AT870WifiIP", Settings.Default.AT870WifiIP);
				_at870.Start(
					_clientUtil.GetIntValue("AT870Port", Settings.Default.AT870Port)
				);
			}
			// Morphic
			if (_clientUtil.GetBoolValue("Morphic", Settings.Default.Morphic))
			{
				_morphic.IsWifi = _clientUtil.GetBoolValue("MorphicWifi", Settings.Default.MorphicWifi);
				_morphic.WifiIPAddress = _clientUtil.GetStrValue("MorphicWifiIP", Settings.Default.MorphicWifiIP);
				_morphic.Start(
					_clientUtil.GetIntValue("MorphicPort", Settings.Default.MorphicPort)
				);
			}
			// DENSO
			if (_clientUtil.GetBoolValue("DENSO", Settings.Default.DENSO))
			{
				_denso.IsWifi = _clientUtil.GetBoolValue("DENSOWifi", Settings.Default.DENSOWifi);
				_denso.WifiIPAddress = _clientUtil.GetStrValue("DENSOWifiIP", Settings.Default.DENSOWifiIP);
				_denso.Start(
					_clientUtil.GetIntValue("DENSOPort", Settings.Default.DENSOPort)
				);
			}
			// KDC200
			if (_clientUtil.GetBoolValue("KDC200", Settings.Default.KDC200))
			{
				_kdc200.Start(
					_clientUtil.GetIntValue("KDC200Port", Settings.Default.KDC200Port)
				);
			}
			// MRFID
			if (_clientUtil.GetBoolValue("MRFID", Settings.Default.MRFID))
			{
				_mrfid.Start(
					_clientUtil.GetIntValue("MRFIDPort", Settings.Default.MRFIDPort)
				);
			}
			// ASI4300
			if (_clientUtil.GetBoolValue("ASI4300", Settings.Default.ASI4300))
			{
				_asi4300.Start(
					_clientUtil.GetIntValue("ASI4300Port", Settings.Default.ASI4300Port)
				);
			}
			// BALTECH
			if (_clientUtil.GetBoolValue("BALTECH", Settings.Default.BALTECH))
			{
				// Both protocol flags are read independently and passed through as given,
				// alongside the port.
				_baltech.Start(
					_clientUtil.GetIntValue("BALTECHPort", Settings.Default.BALTECHPort),
					_clientUtil.GetBoolValue("BALTECH15693", Settings.Default.BALTECH15693),
					_clientUtil.GetBoolValue("BALTECH14443", Settings.Default.BALTECH14443)
				);
			}
			// MurataUHF
			if (_clientUtil.GetBoolValue("MurataUHF", Settings.Default.MurataUHF))
			{
				_murata_uhf.Start(
					_clientUtil.GetIntValue("MurataUHFPow", Settings.Default.MurataUHFPow)
				);
			}
			// BLASTER
			if (_clientUtil.GetBoolValue("Blaster", Settings.Default.Blaster))
			{
				_blaster.Start(
					_clientUtil.GetIntValue("BlasterPort", Settings.Default.BlasterPort),
					_clientUtil.GetIntValue("BlasterPow", Settings.Default.BlasterPow)
				);
			}
			// AT388
			if (_clientUtil.GetBoolValue("AT388", Settings.Default.AT388))
			{
				_at388.Start(
					_clientUtil.GetIntValue("AT388Port", Settings.Default.AT388Port),
					_clientUtil.GetIntValue("AT388Pow", Settings.Default.AT388Pow)
				);
			}
			// ATD100
			if (_clientUtil.GetBoolValue("ATD100", Settings.Default.ATD100))
			{
				_atd100.Start(
					_clientUtil.GetIntValue("ATD100Port", Settings.Default.ATD100Port),
					_clientUtil.GetIntValue("ATD100Pow", Settings.Default.ATD100Pow),
					_clientUtil.GetBoolValue("ATD100Buzzer", Settings.Default.ATD100Buzzer)
				);
			}
			// STIX
			if (_clientUtil.GetBoolValue("Stix", Settings.Default.Stix))
			{
				_stix.Start(
					_clientUtil.GetIntValue("StixPow", Settings.Default.StixPow)
				);
			}
			// UR30
			if (_clientUtil.GetBoolValue("UR30", Settings.Default.UR30))
			{
				// UR30Trigger is passed to Start here. It also decides, in StartGateReaders and
				// StopGateReaders, whether UR30 polling runs.
				_ur30.Start(
					_clientUtil.GetIntValue("UR30Port", Settings.Default.UR30Port),
					_clientUtil.GetIntValue("UR30Pow", Settings.Default.UR30Pow),
					_clientUtil.GetBoolValue("UR30Trigger", Settings.Default.UR30Trigger)
				);
			}
			// Android
			if (_clientUtil.GetBoolValue("Android", Settings.Default.Android))
			{
				_android.IsWifi = _clientUtil.GetBoolValue("AndroidWifi", Settings.Default.AndroidWifi);
				_android.WifiIPAddress = _clientUtil.GetStrValue("AndroidWifiIP", Settings.Default.AndroidWifiIP);
				_android.Start(
					_clientUtil.GetIntValue("AndroidPort", Settings.Default.AndroidPort)
				);
			}
			// NR800
			if (_clientUtil.GetBoolValue("NR800", Settings.Default.NR800))
			{
				_nr800.Start(
					_clientUtil.GetIntValue("NR800Port", Settings.Default.NR800Port),
					_clientUtil.GetIntValue("NR800Pow", Settings.Default.NR800Pow)
				);
			}
			// UTRSHR
			if (_clientUtil.GetBoolValue("UTRSHR", Settings.Default.UTRSHR))
			{
				_utrshr.Start(
					_clientUtil.GetIntValue("UTRSHRPort", Settings.Default.UTRSHRPort),
					_clientUtil.GetIntValue("UTRSHRPow", Settings.Default.UTRSHRPow)
				);
			}
			// MR11
			if (_clientUtil.GetBoolValue("MR11", Settings.Default.MR11))
			{
				_mr11.Start(
					_clientUtil.GetIntValue("MR11Port", Settings.Default.MR11Port)
				);
			}
			// V780
			if (_clientUtil.GetBoolValue("V780", Settings.Default.V780))
			{
				// V780 is started with an IP string rather than a port. Its polling is started
				// separately in StartGateReaders.
				_v780.Start(
					_clientUtil.GetStrValue("V780IP", Settings.Default.V780IP),
					_clientUtil.GetIntValue("V780Pow", Settings.Default.V780Pow)
				);
			}
		}

		/// <summary>
		/// ゲートリーダーの読取り開始
		/// </summary>
		private void StartGateReaders()
		{
			// Alien
			if (_clientUtil.GetBoolValue("Alien", Settings.Default.Alien))
			{
				((ALRReader)_alien).Start(
					_clientUtil.GetStrValue("AlienIP", Settings.Default.AlienIP),
					_clientUtil.GetIntValue("AlienPow", Settings.Default.AlienPow)
				);
			}
			// Impinj
			if (_clientUtil.GetBoolValue("Impinj", Settings.Default.Impinj))
			{
				((Revolution)_impinj).Start(
					_clientUtil.GetStrValue("ImpinjIP", Settings.Default.ImpinjIP),
					_clientUtil.GetIntValue("ImpinjPow", Settings.Default.ImpinjPow),
					_clientUtil.GetIntValue("ImpinjReaderMode", Settings.Default.ImpinjReaderMode),
					_clientUtil.GetIntValue("ImpinjSearchMode", Settings.Default.ImpinjSearchMode),
					_clientUtil.GetIntValue("ImpinjSession", Settings.Default.ImpinjSession),
					_clientUtil.GetIntValue("ImpinjTagPopulation", Settings.Default.ImpinjTagPopulation),
					_clientUtil.GetBoolValue("ImpinjFreq1", Settings.Default.ImpinjFreq1),
					_clientUtil.GetBoolValue("ImpinjFreq2", Settings.Default.ImpinjFreq2),
					_clientUtil.GetBoolValue("ImpinjFreq3", Settings.Default.ImpinjFreq3),
					_clientUtil.GetBoolValue("ImpinjFreq4", Settings.Default.ImpinjFreq4)
				);
			}
			// UR30
			if (_clientUtil.GetBoolValue("UR30", Settings.Default.UR30) && !_clientUtil.GetBoolValue("UR30Trigger", Settings.Default.UR30Trigger))
			{
				// Polling starts only when UR30 is enabled and its trigger setting is off.
				// StopGateReaders tests the same pair of settings, so the stop matches the start.
				_ur30.StartPolling();
			}
			// MASPRO
			if (_clientUtil.GetBoolValue("MASPRO", Settings.Default.MASPRO))
			{
				((MASPRO)_maspro).Start(
					_clientUtil.GetIntValue("MASPROPort", Settings.Default.MASPROPort),
					_clientUtil.GetIntValue("MASPROPow", Settings.Default.MASPROPow)
				);
			}
			// ATM2000
			if (_clientUtil.GetBoolValue("ATM2000", Settings.Default.ATM2000))
			{
				((ATM2000)_atm2000).Start(
					_clientUtil.GetIntValue("ATM2000Port", Settings.Default.ATM2000Port),
					_clientUtil.GetIntValue("ATM2000Pow", Settings.Default.ATM2000Pow)
				);
			}
			// A312
			if (_clientUtil.GetBoolValue("A312", Settings.Default.A312))
			{
				((A312)_a312).Start(
					_clientUtil.GetStrValue("A312IP", Settings.Default.A312IP),
					_clientUtil.GetIntValue("A312Pow", Settings.Default.A312Pow)
				);
			}
			// UTRSUN
			if (_clientUtil.GetBoolValue("UTRSUN", Settings.Default.UTRSUN))
			{
				((TAKAYA)_utrsun).Start(
					_clientUtil.GetIntValue("UTRSUNPort", Settings.Default.UTRSUNPort),
					_clientUtil.GetIntValue("UTRSUNPow", Settings.Default.UTRSUNPow)
				);
			}
			// TR3
			if (_clientUtil.GetBoolValue("TR3", Settings.Default.TR3))
			{
				// Unlike the cast calls above, TR3's Start is reached through the field directly.
				_tr3.Start(
					_clientUtil.GetIntValue("TR3Port", Settings.Default.TR3Port)
				);
			}
			// V780
			if (_clientUtil.GetBoolValue("V780", Settings.Default.V780))
			{
				// No parameters are given here. V780's IP and power are applied by its Start call
				// in StartReaders.
				_v780.PollingStart();
			}
		}

		/// <summary>
		/// 読取り停止
		/// </summary>
		private void StopReaders()
		{
			// FeliCa
			if (_clientUtil.GetBoolValue("FeliCa", Settings.Default.FeliCa) && _felica != null)
			{
				// The order is Stop, then Dispose, then null. Clearing the field lets the next
				// StartReaders reach its create branch and subscribe the handlers on a new
				// instance. The null test makes a second StopReaders call do nothing for these
				// three readers.
				_felica.Stop();
				_felica.Dispose();
				_felica = null;
			}
			// ACS
			if (_clientUtil.GetBoolValue("ACS", Settings.Default.ACS) && _acr122 != null)
			{
				_acr122.Stop();
				_acr122.Dispose();
				_acr122 = null;
			}
			// TOKIN
			if (_clientUtil.GetBoolValue("TOKIN", Settings.Default.TOKIN) && _tokin != null)
			{
				_tokin.Stop();
				_tokin.Dispose();
				_tokin = null;
			}
			// MRFID
			if (_clientUtil.GetBoolValue("MRFID", Settings.Default.MRFID))
			{
				// Each flag is read again at stop time, so a reader is stopped only if its setting
				// is still on. These readers are stopped but not disposed or cleared, and the next
				// start reuses them.
				_mrfid.Stop();
			}
			// AT870
			if (_clientUtil.GetBoolValue("AT870", Settings.Default.AT870))
			{
				_at870.Stop();
			}
			// Morphic
			if (_clientUtil.GetBoolValue("Morphic", Settings.Default.Morphic))
			{
				_morphic.Stop();
			}
			// DENSO
			if (_clientUtil.GetBoolValue("DENSO", Settings.Default.DENSO))
			{
				_denso.Stop();
			}
			// KDC200
			if (_clientUtil.GetBoolValue("KDC200", Settings.Default.KDC200))
			{
				_kdc200.Stop();
			}
			// ASI4300
			if (_clientUtil.GetBoolValue("ASI4300", Settings.Default.ASI4300))
			{
				_asi4300.Stop();
			}
			// BALTECH
			if (_clientUtil.GetBoolValue("BALTECH", Settings.Default.BALTECH))
			{
				_baltech.Stop();
			}
			// MurataUHF
			if (_clientUtil.GetBoolValue("MurataUHF", Settings.Default.MurataUHF))
			{
				_murata_uhf.Stop();
			}
			// BLASTER
			if (_clientUtil.GetBoolValue("Blaster", Settings.Default.Blaster))
			{
				_blaster.Stop();
			}
			// AT388
			if (_clientUtil.GetBoolValue("AT388", Settings.Default.AT388))
			{
				_at388.Stop();
			}
			// ATD100
			if (_clientUtil.GetBoolValue("ATD100", Settings.Default.ATD100))
			{
				_atd100.Stop();
			}
			// STIX
			if (_clientUtil.GetBoolValue("Stix", Settings.Default.Stix))
			{
				_stix.Stop();
			}
			// UR30
			if (_clientUtil.GetBoolValue("UR30", Settings.Default.UR30))
			{
				// UR30 is stopped whatever its trigger setting. Its polling is stopped separately
				// in StopGateReaders.
				_ur30.Stop();
			}
			// Android
			if (_clientUtil.GetBoolValue("Android", Settings.Default.Android))
			{
				_android.Stop();
			}
			// NR800
			if (_clientUtil.GetBoolValue("NR800", Settings.Default.NR800))
			{
				_nr800.Stop();
			}
			// UTRSHR
			if (_clientUtil.GetBoolValue("UTRSHR", Settings.Default.UTRSHR))
			{
				_utrshr.Stop();
			}
			// MR11
			if (_clientUtil.GetBoolValue("MR11", Settings.Default.MR11))
			{
				_mr11.Stop();
			}
			// V780
			if (_clientUtil.GetBoolValue("V780", Settings.Default.V780))
			{
				// Stops the V780 reader itself. PollingStop is issued from StopGateReaders.
				_v780.Stop();
			}
		}

		/// <summary>
		/// ゲートリーダーの読取り停止
		/// </summary>
		private void StopGateReaders()
		{
			// Alien
			if (_clientUtil.GetBoolValue("Alien", Settings.Default.Alien))
			{
				// This group pairs with StartGateReaders. V780 and UR30 polling are stopped here,
				// while their readers themselves are stopped in StopReaders.
				_alien.Stop();
			}
			// V780
			if (_clientUtil.GetBoolValue("V780", Settings.Default.V780))
			{
				// V780 polling stops second here, although StartGateReaders starts it last.
				_v780.PollingStop();
			}
			// Impinj
			if (_clientUtil.GetBoolValue("Impinj", Settings.Default.Impinj))
			{
				// Stop calls in this method go through the fields without the casts used in
				// StartGateReaders, since Stop takes no reader-specific arguments.
				_impinj.Stop();
			}
			// UR30
			if (_clientUtil.GetBoolValue("UR30", Settings.Default.UR30) && !_clientUtil.GetBoolValue("UR30Trigger", Settings.Default.UR30Trigger))
			{
				// Uses the same condition as the start side, so polling is stopped only where it
				// was started, as long as the settings have not changed in between.
				_ur30.StopPolling();
			}
			// MASPRO
			if (_clientUtil.GetBoolValue("MASPRO", Settings.Default.MASPRO))
			{
				_maspro.Stop();
			}
			// ATM2000
			if (_clientUtil.GetBoolValue("ATM2000", Settings.Default.ATM2000))
			{
				_atm2000.Stop();
			}
			// A312
			if (_clientUtil.GetBoolValue("A312", Settings.Default.A312))
			{
				_a312.Stop();
			}
			// UTRSUN
			if (_clientUtil.GetBoolValue("UTRSUN", Settings.Default.UTRSUN))
			{
				_utrsun.Stop();
			}
			// TR3
			if (_clientUtil.GetBoolValue("TR3", Settings.Default.TR3))
			{
				_tr3.Stop();
			}
		}

		/// <summary>
		/// Cancel is left untouched, so this handler never keeps the workbook from closing.
		/// </summary>
		private void ThisWorkbook_BeforeClose(ref bool Cancel)
		{

		}

		/// <summary>
		/// Hex文字列判定
		/// </summary>
		private bool IsHexString(string s)
		{
			// Null and empty input both return false, so a blank value is never treated as hex.
			if (string.IsNullOrEmpty(s)) return false;

			foreach (char c in s)
			{
				// Uri.IsHexDigit accepts only 0-9, a-f and A-F. For example, "1A2f" passes, while
				// "0x1A" fails on the x and "1A 2F" fails on the space.
				if (!Uri.IsHexDigit(c)) return false;
			}
			return true;
		}

		private string GetZPLBinaryString(string data)
		{
			// Empty or whitespace-only input returns an empty string, and a null input throws at
			// Trim. The check uses the trimmed text, but the untrimmed string is what gets encoded
			// below.
			if (data.Trim().Length == 0)
				return "";

			// Each UTF-8 byte becomes two uppercase hex digits preceded by an underscore. For
			// "AB", the bytes are 41 and 42, BitConverter yields "41-42", the dashes become
			// underscores, and the result is "_41_42". "é" becomes "_C3_A9", and a leading space
			// adds "_20".
			return "_" + BitConverter.ToString(Encoding.UTF8.GetBytes(data)).Replace("-", "_");
		}
	}
}
