/*
 * Carries the attenuation from CmdGetRadioPow as a positive number; it is -1 on abort or on a
 * reply that cannot be parsed.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetRadioPow()イベント
	/// </summary>
	internal class GetRadioPowEventArgs : DOTREventArgs
	{
		private int _currentDecreaseDecibel;
		internal int CurrentDecreaseDecibel
		{
			get { return this._currentDecreaseDecibel; }
			set { this._currentDecreaseDecibel = value; }
		}
	}
}
