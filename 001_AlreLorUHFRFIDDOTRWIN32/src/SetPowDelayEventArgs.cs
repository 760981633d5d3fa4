namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetPowDelay()イベント
	/// </summary>
	internal class SetPowDelayEventArgs : DOTREventArgs
	{
	}
}
