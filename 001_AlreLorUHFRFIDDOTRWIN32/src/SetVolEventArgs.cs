namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetBuzzer()イベント
	/// </summary>
	internal class SetVolEventArgs : DOTREventArgs
	{
	}
}
