/*
 * Starts and stops a large set of reader devices, each device block gated by a boolean setting
 * read through _clientUtil, with a Settings default as fallback. StartReaders first sets the
 * static acquire mode on DorlatixHandy and then walks its device blocks in a fixed order.
 * StartReaders2 starts a further group and begins polling for one device, and StopReaders walks
 * the flags again and stops what they name. Three readers are created lazily and wired to the
 * shared DorlatixHandy_Connected, DorlatixHandy_Disconnected and DorlatixHandy_FindTag handlers,
 * and StopReaders disposes and nulls them so the next start builds and wires them anew. Every
 * decision reads its setting at call time, so start and stop follow whatever the settings hold at
 * that moment.
 */
using System;
using System.Windows.Forms;
using FenbeLor;
using System.Net.NetworkInformation;
using Apulsetech;
using System.Management;
using Microsoft.Office.Interop.Excel;
using TEValue = SynoLin.Properties.Settings;

namespace SynoLin
{
	public sealed partial class ThisWorkbook
	{
		/// <summary>
		/// すべてのリーダの起動
		/// </summary>
		private void StartReaders()
		{
			// This runs before any device block and whether or not any device is enabled. A Mode
			// of 0 selects GLOBALSCROLL, and any other value, such as 1, 2 or -1, selects
			// INVENTORY. The value is assigned on the DorlatixHandy type itself, not on an
			// instance, so it applies to every user of that type.
			if(_clientUtil.GetIntValue("Mode", TEValue.Default.Mode) == 0)
			{
				DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.GLOBALSCROLL;
			}
			else
			{
				DorlatixHandy.AcquireMode = DorlatixHandy.ACQUIREMODE.INVENTORY;
			}

			//Brother起動
			if(_clientUtil.GetBoolValue("Brother", TEValue.Default.Brother))
			{
				_rl700s.Start(false, ""); //デフォルトバイブオフ
			}

			//ACSシリアルポート起動
			if(_clientUtil.GetBoolValue("ACS", TEValue.Default.ACS))
			{
				// The reader is built only while the field is null: on the first start, or after
				// StopReaders has nulled it. The three handlers are therefore attached once per
				// instance, and a second StartReaders without a stop in between reuses the same
				// object instead of subscribing twice.
				if(_acr122 == null)
				{
					_acr122 = new SynoLin.ACR122("ACR122");
					_acr122.Connected += new System.EventHandler(DorlatixHandy_Connected);
					_acr122.Disconnected += new System.EventHandler(DorlatixHandy_Disconnected);
					_acr122.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
				}
				// The hash flag and key are read from settings on each start call, not at
				// construction. A repeated start on the reused instance therefore still passes the
				// current values.
				_acr122.Start(_clientUtil.GetBoolValue("ACSHash", TEValue.Default.ACSHash), _clientUtil.GetStrValue("ACSHashKey", TEValue.Default.ACSHashKey));
			}

			//東光高岳
			if(_clientUtil.GetBoolValue("TOKIN", TEValue.Default.TOKIN))
			{
				// This uses the same lazy pattern as the block above. Construction and handler
				// wiring happen only while _tokin is null, and StopReaders resets it to null after
				// disposing it.
				if(_tokin == null)
				{
					_tokin = new SynoLin.ICT3153();
					_tokin.Connected += new System.EventHandler(DorlatixHandy_Connected);
					_tokin.Disconnected += new System.EventHandler(DorlatixHandy_Disconnected);
					_tokin.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
				}
				_tokin.Start();
			}

			//FeliCa
			if(_clientUtil.GetBoolValue("FeliCa", TEValue.Default.FeliCa))
			{
				// FeliCa uses the same ACR122 class as ACS under a different name, so both go to
				// the shared DorlatixHandy handlers. The two are told apart only by that constructor
				// name.
				if(_felica == null)
				{
					_felica = new SynoLin.ACR122("PaSoRi");
					_felica.Connected += new System.EventHandler(DorlatixHandy_Connected);
					_felica.Disconnected += new System.EventHandler(DorlatixHandy_Disconnected);
					_felica.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
				}
				// This instance reads its own hash flag and key settings, separate from the pair
				// passed to the first instance above, although both use the same class.
				_felica.Start(_clientUtil.GetBoolValue("FeliCaHash", TEValue.Default.FeliCaHash), _clientUtil.GetStrValue("FeliCaHashKey", TEValue.Default.FeliCaHashKey));
			}

			//Panasonic起動
			if(_clientUtil.GetBoolValue("Panasonic", TEValue.Default.Panasonic))
			{
				// PanaKind is read again for each comparison. A value of 4 picks the first
				// constructor with its fixed string, 3 picks the second, and any other value, such
				// as 0, 1 or 5, falls through to the last.
				if(_clientUtil.GetIntValue("PanaKind", TEValue.Default.PanaKind) == 4)
				{
					_pana = new SynoLin.AT870Handy("JT-H320");
				}
				else if(_clientUtil.GetIntValue("PanaKind", TEValue.Default.PanaKind) == 3)
				{
					_pana = new SynoLin.PanasonicHandy2();
				}
				else
				{
					_pana = new SynoLin.PanasonicHandy();
				}
				// Unlike the three lazily created readers, _pana is constructed anew on every
				// enabled start, and the handlers are attached to that fresh object each time.
				_pana.Connected += new System.EventHandler(DorlatixHandy_Connected);
				_pana.Disconnected += new System.EventHandler(DorlatixHandy_Disconnected);
				_pana.FindTag += new DorlatixHandyEventHandler(DorlatixHandy_FindTag);
				// Port2 is a setting separate from the Port value used by the MonitorStart call
				// below.
				_pana.Start(_clientUtil.GetIntValue("Port2", TEValue.Default.Port2));
			}

			//Toray起動
			if(_clientUtil.GetBoolValue("Dorlatix", TEValue.Default.Dorlatix))
			{
				// Dorlatix power is passed inverted: 255 minus the saved Power value, so Power 0
				// gives 255 and Power 55 gives 200. This only stays in byte range while Power is
				// between 0 and 255. The last argument is the fixed 2000 cast to uint that
				// MonitorStart expects.
				DorlatixHandy.MonitorStart(_clientUtil.GetIntValue("Port", TEValue.Default.Port), 255 - _clientUtil.GetIntValue("Power", TEValue.Default.Power), _clientUtil.GetIntValue("Polling", TEValue.Default.Polling), (uint)2000);
			}

			//AT870起動
			if(_clientUtil.GetBoolValue("AT870", TEValue.Default.AT870))
			{
				// The connection mode and address are assigned from settings on every start, ahead
				// of Start, which itself receives only the port. The same three steps repeat for
				// each Wifi-capable reader further down.
				_at870.IsWifi = _clientUtil.GetBoolValue("AT870Wifi",TEValue.Default.AT870Wifi);
				_at870.WifiIPAddress = _clientUtil.GetStrValue("AT870WifiIP", TEValue.Default.AT870WifiIP);
				_at870.Start(_clientUtil.GetIntValue("AT870Port",TEValue.Default.AT870Port));		
			}

			//IU9061-AR起動
			if(_clientUtil.GetBoolValue("IU9061", TEValue.Default.IU9061))
			{
				_iu9061.IsWifi = _clientUtil.GetBoolValue("IU9061Wifi",TEValue.Default.IU9061Wifi);
				_iu9061.WifiIPAddress = _clientUtil.GetStrValue("IU9061WifiIP", TEValue.Default.IU9061WifiIP);
				_iu9061.Start(_clientUtil.GetIntValue("IU9061Port", TEValue.Default.IU9061Port));
			}

			//morphicストア端末起動
			if(_clientUtil.GetBoolValue("Morphic", TEValue.Default.Morphic))
			{
				_morphic.IsWifi = _clientUtil.GetBoolValue("MorphicWifi",TEValue.Default.MorphicWifi);
				_morphic.WifiIPAddress = _clientUtil.GetStrValue("MorphicWifiIP", TEValue.Default.MorphicWifiIP);
				_morphic.Start(_clientUtil.GetIntValue("MorphicPort", TEValue.Default.MorphicPort));
			}

			//デンソーDT-X10
			if(_clientUtil.GetBoolValue("DENSO", TEValue.Default.DENSO))
			{
				_denso.IsWifi = _clientUtil.GetBoolValue("DENSOWifi",TEValue.Default.DENSOWifi);
				_denso.WifiIPAddress = _clientUtil.GetStrValue("DENSOWifiIP", TEValue.Default.DENSOWifiIP);
				_denso.Start(_clientUtil.GetIntValue("DENSOPort", TEValue.Default.DENSOPort));
			}

			//Welcat起動
			if(_clientUtil.GetBoolValue("Welcat", TEValue.Default.Welcat))
			{
				_xit200.Start(_clientUtil.GetIntValue("WelcatPort", TEValue.Default.WelcatPort));
			}

			//DATALOGIC起動
			if(_clientUtil.GetBoolValue("DTX8", TEValue.Default.DTX8))
			{
				_dtx8.IsWifi = _clientUtil.GetBoolValue("DTX8Wifi",TEValue.Default.DTX8Wifi);
				_dtx8.WifiIPAddress = _clientUtil.GetStrValue("DTX8WifiIP", TEValue.Default.DTX8WifiIP);
				_dtx8.Start(_clientUtil.GetIntValue("DTX8Port",TEValue.Default.DTX8Port));		
			}

			//DHT126S
			if(_clientUtil.GetBoolValue("DHT126S", TEValue.Default.DHT126S))
			{
				_dht126s.Start(_clientUtil.GetIntValue("DHT126SPort", TEValue.Default.DHT126SPort));
			}

			//HF波プロ
			if(_clientUtil.GetBoolValue("HFPB", TEValue.Default.HFPB))
			{
				_hfpb.Start(_clientUtil.GetIntValue("HFPBPort", TEValue.Default.HFPBPort));
			}

			//日本装置
			if(_clientUtil.GetBoolValue("KDC200", TEValue.Default.KDC200))
			{
				_kdc200.Start(_clientUtil.GetIntValue("KDC200Port", TEValue.Default.KDC200Port));
			}

			//マスプロ
			if(_clientUtil.GetBoolValue("MRFID", TEValue.Default.MRFID))
			{
				_mrfid.Start(_clientUtil.GetIntValue("MRFIDPort", TEValue.Default.MRFIDPort));
			}

			//ASI4300
			if(_clientUtil.GetBoolValue("ASI4300", TEValue.Default.ASI4300))
			{
				_asi4300.Start(_clientUtil.GetIntValue("ASI4300Port", TEValue.Default.ASI4300Port));
			}

			//Appulsetech
			if(_clientUtil.GetBoolValue("Magellan", TEValue.Default.Magellan))
			{
				// Network readers like this one take an IP string from settings where the serial
				// readers take a port number.
				_magellan.Start(_clientUtil.GetStrValue("MagellanIP", TEValue.Default.MagellanIP), 0); //デフォルトバイブオフ
			}

			//CIDS
			if(_clientUtil.GetBoolValue("CIDS", TEValue.Default.CIDS))
			{
				_securityLocker.Start(_clientUtil.GetStrValue("CIDSIP", TEValue.Default.CIDSIP), 0); //デフォルトバイブオフ
			}

			//BALTECH
			if(_clientUtil.GetBoolValue("BALTECH", TEValue.Default.BALTECH))
			{
				// The port is passed with two independent protocol flags. Both flags are always
				// read and passed, so the device receives an explicit true or false for each.
				_baltech.Start(_clientUtil.GetIntValue("BALTECHPort", TEValue.Default.BALTECHPort), 
					_clientUtil.GetBoolValue("BALTECH15693", TEValue.Default.BALTECH15693), 
					_clientUtil.GetBoolValue("BALTECH14443", TEValue.Default.BALTECH14443));
			}

			//Atid2 ATA100
			if(_clientUtil.GetBoolValue("Atid2", TEValue.Default.Atid2))
			{
				_ata100.Start(_clientUtil.GetIntValue("Atid2Port", TEValue.Default.Atid2Port));
			}


			//MURATA UHF
			if(_clientUtil.GetBoolValue("MurataUHF", TEValue.Default.MurataUHF))
			{
				// Only a power value is passed here, with no port, as with _stix further down.
				_murata_uhf.Start(_clientUtil.GetIntValue("MurataUHFPow", TEValue.Default.MurataUHFPow));
			}

			//NIKI Blaster
			if(_clientUtil.GetBoolValue("Blaster", TEValue.Default.Blaster))
			{
				_blaster.Start(_clientUtil.GetIntValue("BlasterPort", TEValue.Default.BlasterPort), _clientUtil.GetIntValue("BlasterPow", TEValue.Default.BlasterPow));
			}

			//ATID AT388
			if(_clientUtil.GetBoolValue("AT388", TEValue.Default.AT388))
			{
				_at388.Start(_clientUtil.GetIntValue("AT388Port", TEValue.Default.AT388Port), _clientUtil.GetIntValue("AT388Pow", TEValue.Default.AT388Pow));
			}

			//ATID ATD100
			if(_clientUtil.GetBoolValue("ATD100", TEValue.Default.ATD100))
			{
				// The third argument is a buzzer flag, passed exactly as read from settings.
				_atd100.Start(_clientUtil.GetIntValue("ATD100Port", TEValue.Default.ATD100Port), _clientUtil.GetIntValue("ATD100Pow", TEValue.Default.ATD100Pow), _clientUtil.GetBoolValue("ATD100Buzzer", TEValue.Default.ATD100Buzzer));
			}

			//Stix
			if(_clientUtil.GetBoolValue("Stix", TEValue.Default.Stix))
			{
				_stix.Start(_clientUtil.GetIntValue("StixPow", TEValue.Default.StixPow));
			}

			//UR30
			if(_clientUtil.GetBoolValue("UR30", TEValue.Default.UR30))
			{
				// The third argument is the UR30Trigger flag. StartReaders2 reads the same setting
				// to decide whether to call StartPolling on _ur30.
				_ur30.Start(_clientUtil.GetIntValue("UR30Port", TEValue.Default.UR30Port), _clientUtil.GetIntValue("UR30Pow", TEValue.Default.UR30Pow), _clientUtil.GetBoolValue("UR30Trigger", TEValue.Default.UR30Trigger));
			}

			//Androidスマホの起動
			if(_clientUtil.GetBoolValue("Android", TEValue.Default.Android))
			{
				_android.IsWifi = _clientUtil.GetBoolValue("AndroidWifi",TEValue.Default.AndroidWifi);
				_android.WifiIPAddress = _clientUtil.GetStrValue("AndroidWifiIP", TEValue.Default.AndroidWifiIP);
				_android.Start(_clientUtil.GetIntValue("AndroidPort",TEValue.Default.AndroidPort));
			}

			//ATS100の起動
			if(_clientUtil.GetBoolValue("ATS100", TEValue.Default.ATS100))
			{
				_ats100.IsWifi = _clientUtil.GetBoolValue("ATS100Wifi",TEValue.Default.ATS100Wifi);
				_ats100.WifiIPAddress = _clientUtil.GetStrValue("ATS100WifiIP", TEValue.Default.ATS100WifiIP);
				_ats100.Start(_clientUtil.GetIntValue("ATS100Port", TEValue.Default.ATS100Port));
			}

			//SP1の起動
			if(_clientUtil.GetBoolValue("SP1", TEValue.Default.SP1))
			{
				_sp1.IsWifi = _clientUtil.GetBoolValue("SP1Wifi", TEValue.Default.SP1Wifi);
				_sp1.WifiIPAddress = _clientUtil.GetStrValue("SP1WifiIP", TEValue.Default.SP1WifiIP);
				_sp1.Start(_clientUtil.GetIntValue("SP1Port",TEValue.Default.SP1Port));
			}

			//RFD2000の起動
			if(_clientUtil.GetBoolValue("RFD2000", TEValue.Default.RFD2000))
			{
				_rfd2000.IsWifi = _clientUtil.GetBoolValue("RFD2000Wifi",TEValue.Default.RFD2000Wifi);
				_rfd2000.WifiIPAddress = _clientUtil.GetStrValue("RFD2000WifiIP", TEValue.Default.RFD2000WifiIP);
				_rfd2000.Start(_clientUtil.GetIntValue("RFD2000Port",TEValue.Default.RFD2000Port));
			}

			//RFD8500の起動
			if(_clientUtil.GetBoolValue("RFD8500", TEValue.Default.RFD8500))
			{
				_rfd8500.IsWifi = _clientUtil.GetBoolValue("RFD8500Wifi",TEValue.Default.RFD8500Wifi);
				_rfd8500.WifiIPAddress = _clientUtil.GetStrValue("RFD8500WifiIP", TEValue.Default.RFD8500WifiIP);
				_rfd8500.Start(_clientUtil.GetIntValue("RFD8500Port",TEValue.Default.RFD8500Port));
			}

			//a811の起動
			if(_clientUtil.GetBoolValue("a811", TEValue.Default.a811))
			{
				_a811.IsWifi = _clientUtil.GetBoolValue("a811Wifi",TEValue.Default.a811Wifi);
				_a811.WifiIPAddress = _clientUtil.GetStrValue("a811WifiIP", TEValue.Default.a811WifiIP);
				_a811.Start(_clientUtil.GetIntValue("a811Port",TEValue.Default.a811Port));
			}

			//NR800の起動
			if(_clientUtil.GetBoolValue("NR800", TEValue.Default.NR800))
			{
				// This reader takes port and power only. Unlike its neighbours, it has no Wifi
				// properties set.
				_nr800.Start(_clientUtil.GetIntValue("NR800Port", TEValue.Default.NR800Port), _clientUtil.GetIntValue("NR800Pow", TEValue.Default.NR800Pow));
			}

			//RFR900の起動
			if(_clientUtil.GetBoolValue("RFR900", TEValue.Default.RFR900))
			{
				_rfr900.IsWifi = _clientUtil.GetBoolValue("RFR900Wifi",TEValue.Default.RFR900Wifi);
				_rfr900.WifiIPAddress = _clientUtil.GetStrValue("RFR900WifiIP", TEValue.Default.RFR900WifiIP);
				_rfr900.Start(_clientUtil.GetIntValue("RFR900Port",TEValue.Default.RFR900Port));
			}

			//MC3330Rの起動
			if(_clientUtil.GetBoolValue("MC3330R", TEValue.Default.MC3330R))
			{
				_mc3330r.IsWifi = _clientUtil.GetBoolValue("MC3330RWifi",TEValue.Default.MC3330RWifi);
				_mc3330r.WifiIPAddress = _clientUtil.GetStrValue("MC3330RWifiIP", TEValue.Default.MC3330RWifiIP);
				_mc3330r.Start(_clientUtil.GetIntValue("MC3330RPort",TEValue.Default.MC3330RPort));
			}

			//KDC470の起動
			if(_clientUtil.GetBoolValue("KDC470", TEValue.Default.KDC470))
			{
				_kdc470.IsWifi = _clientUtil.GetBoolValue("KDC470Wifi",TEValue.Default.KDC470Wifi);
				_kdc470.WifiIPAddress = _clientUtil.GetStrValue("KDC470WifiIP", TEValue.Default.KDC470WifiIP);
				_kdc470.Start(_clientUtil.GetIntValue("KDC470Port",TEValue.Default.KDC470Port));
			}

			//高屋製作所 シールド送信機 UTRS-H
			if(_clientUtil.GetBoolValue("UTRSHR", TEValue.Default.UTRSHR))
			{
				// UTRSHR has its own flag, port and power settings. The UTRSUN block in
				// StartReaders2 carries the same label comment but reads entirely separate keys.
				_utrshr.Start(_clientUtil.GetIntValue("UTRSHRPort", TEValue.Default.UTRSHRPort), _clientUtil.GetIntValue("UTRSHRPow", TEValue.Default.UTRSHRPow));
			}
		}


		/// <summary>
		/// すべてのリーダの起動
		/// </summary>
		private void StartReaders2()
		{
			//Alien起動
			if(_clientUtil.GetBoolValue("Alien", TEValue.Default.Alien))
			{
				// This second start pass leaves AcquireMode untouched, and creates and wires no
				// reader itself. Each block below only calls a method on an existing field.
				_alien.Start(_clientUtil.GetStrValue("AlienIP", TEValue.Default.AlienIP), _clientUtil.GetIntValue("AlienPow", TEValue.Default.AlienPow));
			}

			//DAG起動
			if(_clientUtil.GetBoolValue("DAG", TEValue.Default.DAG))
			{
				_dag.Start(_clientUtil.GetIntValue("DAGPort", TEValue.Default.DAGPort));
			}

			//Impinj起動
			if(_clientUtil.GetBoolValue("Impinj", TEValue.Default.Impinj))
			{
				// The ten arguments go in fixed order: IP, power, reader mode, search mode,
				// session and tag population, then the four frequency flags, read one by one.
				_impinj.Start(_clientUtil.GetStrValue("ImpinjIP", TEValue.Default.ImpinjIP), _clientUtil.GetIntValue("ImpinjPow", TEValue.Default.ImpinjPow), _clientUtil.GetIntValue("ImpinjReaderMode", TEValue.Default.ImpinjReaderMode), _clientUtil.GetIntValue("ImpinjSearchMode", TEValue.Default.ImpinjSearchMode), _clientUtil.GetIntValue("ImpinjSession", TEValue.Default.ImpinjSession), _clientUtil.GetIntValue("ImpinjTagPopulation", TEValue.Default.ImpinjTagPopulation), 
					_clientUtil.GetBoolValue("ImpinjFreq1", TEValue.Default.ImpinjFreq1), _clientUtil.GetBoolValue("ImpinjFreq2", TEValue.Default.ImpinjFreq2), _clientUtil.GetBoolValue("ImpinjFreq3", TEValue.Default.ImpinjFreq3), _clientUtil.GetBoolValue("ImpinjFreq4", TEValue.Default.ImpinjFreq4));
			}

			//UR30
			if(_clientUtil.GetBoolValue("UR30", TEValue.Default.UR30) && !_clientUtil.GetBoolValue("UR30Trigger", TEValue.Default.UR30Trigger))
			{
				// Polling starts only when the device is enabled and UR30Trigger is false. With
				// the trigger flag true, StartPolling is never called here, but StopReaders still
				// calls Stop under the device flag alone.
				_ur30.StartPolling(); //タグポーリング開始
			}

			//MASPROリーダ 起動
			if(_clientUtil.GetBoolValue("MASPRO", TEValue.Default.MASPRO))
			{
				// This block passes port and power, the same two settings-driven arguments as the
				// ATM2000 and UTRSUN blocks that follow.
				_maspro.Start(_clientUtil.GetIntValue("MASPROPort", TEValue.Default.MASPROPort), _clientUtil.GetIntValue("MASPROPow", TEValue.Default.MASPROPow));
			}

			//ATM2000 起動
			if(_clientUtil.GetBoolValue("ATM2000", TEValue.Default.ATM2000))
			{
				_atm2000.Start(_clientUtil.GetIntValue("ATM2000Port", TEValue.Default.ATM2000Port), _clientUtil.GetIntValue("ATM2000Pow", TEValue.Default.ATM2000Pow));
			}

			//A312 起動
			if(_clientUtil.GetBoolValue("A312", TEValue.Default.A312))
			{
				// This reader is addressed by IP string plus power, like the first block of this
				// method.
				_a312.Start(_clientUtil.GetStrValue("A312IP", TEValue.Default.A312IP), _clientUtil.GetIntValue("A312Pow", TEValue.Default.A312Pow));
			}

			//高屋製作所 シールド送信機 UTRS-H
			if(_clientUtil.GetBoolValue("UTRSUN", TEValue.Default.UTRSUN))
			{
				_utrsun.Start(_clientUtil.GetIntValue("UTRSUNPort", TEValue.Default.UTRSUNPort), _clientUtil.GetIntValue("UTRSUNPow", TEValue.Default.UTRSUNPow));
			}

			//TR3の起動
			if(_clientUtil.GetBoolValue("TR3", TEValue.Default.TR3))
			{
				_tr3.Start(_clientUtil.GetIntValue("TR3Port", TEValue.Default.TR3Port));
			}
		}


		/// <summary>
		/// すべてのリーダの解放
		/// </summary>
		private void StopReaders()
		{
			//FeliCa解放
			if (_clientUtil.GetBoolValue("FeliCa", TEValue.Default.FeliCa))
			{
				// The null check skips the reader when it was never started, for example when the
				// flag was switched on after the last start. The sequence is Stop, then Dispose,
				// then null; the nulling is what lets StartReaders create and wire a new instance
				// next time.
				if (_felica != null)
				{
					_felica.Stop();
					_felica.Dispose();
					_felica = null;
				}
			}

			//ACSシリアルポート解放
			if(_clientUtil.GetBoolValue("ACS", TEValue.Default.ACS))
			{
				// This repeats the stop, dispose and null sequence for the first instance of the
				// shared class. This release order, second instance first, differs from the order
				// in which StartReaders started them.
				if(_acr122 != null)
				{
					_acr122.Stop();
					_acr122.Dispose();
					_acr122 = null;
				}
			}

			//東光高岳解放
			if(_clientUtil.GetBoolValue("TOKIN", TEValue.Default.TOKIN))
			{
				// This is the same release sequence as the two blocks above, which returns _tokin
				// to the null state that StartReaders tests before building it.
				if(_tokin != null)
				{
					_tokin.Stop();
					_tokin.Dispose();
					_tokin = null;
				}
			}
			//マスプロ解放
			if(_clientUtil.GetBoolValue("MRFID", TEValue.Default.MRFID))
			{
				// From here on, readers get only Stop, with no null check, no Dispose and no
				// reset, so the objects stay assigned to their fields. Every flag is read anew at
				// stop time, so a reader started under a flag that has since been turned off is
				// skipped.
				_mrfid.Stop();
			}

			//Panasonic解放
			if(_clientUtil.GetBoolValue("Panasonic", TEValue.Default.Panasonic))
			{
				 // This stops whichever of the three constructors StartReaders last assigned to
				 // _pana, since all three share this one field.
				 _pana.Stop();
			}

			//Toray解放
			if(_clientUtil.GetBoolValue("Dorlatix", TEValue.Default.Dorlatix))
			{
				// This is the static counterpart of the MonitorStart call in StartReaders; no
				// instance is involved.
				DorlatixHandy.MonitorStop();
			}
			//AT870解放
			if(_clientUtil.GetBoolValue("AT870", TEValue.Default.AT870))
			{
				// Each Wifi-capable reader is stopped with the same plain Stop call as the serial
				// ones; its IsWifi and address properties are left as StartReaders set them.
				_at870.Stop();
			}
			//IU9061解放
			if(_clientUtil.GetBoolValue("IU9061", TEValue.Default.IU9061))
			{
				_iu9061.Stop();
			}
			//morphicストア端末の開放
			if(_clientUtil.GetBoolValue("Morphic", TEValue.Default.Morphic))
			{
				_morphic.Stop();
			}

			//デンソーの開放
			if(_clientUtil.GetBoolValue("DENSO", TEValue.Default.DENSO))
			{
				_denso.Stop();
			}

			//Welcat解放
			if(_clientUtil.GetBoolValue("Welcat", TEValue.Default.Welcat))
			{
				_xit200.Stop();
			}
			//DATALOGIC解放
			if(_clientUtil.GetBoolValue("DTX8", TEValue.Default.DTX8))
			{
				_dtx8.Stop();
			}

			//DHT126S解放
			if(_clientUtil.GetBoolValue("DHT126S", TEValue.Default.DHT126S))
			{
				_dht126s.Stop();
			}

			//HF波プロ解放
			if(_clientUtil.GetBoolValue("HFPB", TEValue.Default.HFPB))
			{
				_hfpb.Stop();
			}

			//日本装置解放
			if(_clientUtil.GetBoolValue("KDC200", TEValue.Default.KDC200))
			{
				_kdc200.Stop();
			}
			//ASI4300の解放
			if(_clientUtil.GetBoolValue("ASI4300", TEValue.Default.ASI4300))
			{
				_asi4300.Stop();
			}

			//Appulsetech
			if(_clientUtil.GetBoolValue("Magellan", TEValue.Default.Magellan))
			{
				_magellan.Stop();
			}

			//CIDS
			if(_clientUtil.GetBoolValue("CIDS", TEValue.Default.CIDS))
			{
				_securityLocker.Stop();
			}

			//DOTR解放
			if(_clientUtil.GetBoolValue("DOTR", TEValue.Default.DOTR))
			{
				_dotr.Stop();
			}
			//BALTECH解放
			if(_clientUtil.GetBoolValue("BALTECH", TEValue.Default.BALTECH))
			{
				_baltech.Stop();
			}

			//Atid2 ATA100
			if(_clientUtil.GetBoolValue("Atid2", TEValue.Default.Atid2))
			{
				_ata100.Stop();
			}

			//MURATA UHF
			if(_clientUtil.GetBoolValue("MurataUHF", TEValue.Default.MurataUHF))
			{
				_murata_uhf.Stop();
			}

			//NIKI Blaster UHF
			if(_clientUtil.GetBoolValue("Blaster", TEValue.Default.Blaster))
			{
				_blaster.Stop();
			}

			//AT388 UHF
			if(_clientUtil.GetBoolValue("AT388", TEValue.Default.AT388))
			{
				_at388.Stop();
			}

			//ATD100 UHF
			if(_clientUtil.GetBoolValue("ATD100", TEValue.Default.ATD100))
			{
				_atd100.Stop();
			}
			//Stix
			if(_clientUtil.GetBoolValue("Stix", TEValue.Default.Stix))
			{
				_stix.Stop();
			}
			//UR30
			if(_clientUtil.GetBoolValue("UR30", TEValue.Default.UR30))
			{
				// Stop is called whenever the device flag is set, whether or not StartReaders2
				// began polling.
				_ur30.Stop();
			}

			//Androidスマホの解放
			if(_clientUtil.GetBoolValue("Android", TEValue.Default.Android))
			{
				_android.Stop();
			}

			//ATS100の解放
			if(_clientUtil.GetBoolValue("ATS100", TEValue.Default.ATS100))
			{
				_ats100.Stop();
			}

			//SP1の解放
			if(_clientUtil.GetBoolValue("SP1", TEValue.Default.SP1))
			{
				_sp1.Stop();
			}

			//RFD2000の解放
			if(_clientUtil.GetBoolValue("RFD2000", TEValue.Default.RFD2000))
			{
				_rfd2000.Stop();
			}

			//RFD8500の解放
			if(_clientUtil.GetBoolValue("RFD8500", TEValue.Default.RFD8500))
			{
				_rfd8500.Stop();
			}

			//a811の解放
			if(_clientUtil.GetBoolValue("a811", TEValue.Default.a811))
			{
				_a811.Stop();
			}

			//NR800の解放
			if(_clientUtil.GetBoolValue("NR800", TEValue.Default.NR800))
			{
				_nr800.Stop();
			}
			//RFR900の解放
			if(_clientUtil.GetBoolValue("RFR900", TEValue.Default.RFR900))
			{
				_rfr900.Stop();
			}
			//MC3330R の解放
			if(_clientUtil.GetBoolValue("MC3330R", TEValue.Default.MC3330R))
			{
				_mc3330r.Stop();
			}
			//KDC470 の解放
			if(_clientUtil.GetBoolValue("KDC470", TEValue.Default.KDC470))
			{
				_kdc470.Stop();
			}
			//高屋製作所 シールド送信機 UTRS-H
			if(_clientUtil.GetBoolValue("UTRSHR", TEValue.Default.UTRSHR))
			{
				// The stop list ends here. Its order differs from the start order in StartReaders,
				// with the three lazily created readers released first.
				_utrshr.Stop();
			}
		}
	}
}
