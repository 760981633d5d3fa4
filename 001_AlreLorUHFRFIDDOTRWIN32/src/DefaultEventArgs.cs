namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Default()イベント
	/// </summary>
	internal class DefaultEventArgs : DOTREventArgs
	{
	}
}
