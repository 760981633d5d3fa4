/*
 * Carries the battery level parsed by CmdGetBatteryLevel; an aborted command reports -1 here.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetBatteryLevel()イベント
	/// </summary>
	internal class BatteryLevelEventArgs : DOTREventArgs
	{
		private int _batteryLevel;
		internal int BetteryLevel
		{
			get { return this._batteryLevel; }
			set { this._batteryLevel = value; }
		}
	}
}
