/*
 * Carries the volume read by CmdGetBuzzer; an aborted command reports Unknown here.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetBuzzer()イベント
	/// </summary>
	internal class BuzzerVolumeEventArgs : DOTREventArgs
	{
		private enBuzzerVolume _vol;

		internal enBuzzerVolume BuzzerVolume
		{
			get { return this._vol; }
			set { this._vol = value; }
		}
	}
}
