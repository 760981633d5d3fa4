namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Online()イベント
	/// </summary>
	internal class OnlineEventArgs : DOTREventArgs
	{
	}
}
