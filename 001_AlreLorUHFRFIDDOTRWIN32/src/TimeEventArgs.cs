namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetTime()イベント
	/// </summary>
	internal class TimeEventArgs : DOTREventArgs
	{
	}
}
