namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Enter()イベント
	/// </summary>
	internal class EnterEventArgs : DOTREventArgs
	{
	}
}
