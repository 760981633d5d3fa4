namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetMask()イベント
	/// </summary>
	internal class SetMaskEventArgs : DOTREventArgs
	{
	}
}
