namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Stop()イベント
	/// </summary>
	internal class StopEventArgs : DOTREventArgs
	{
	}
}
