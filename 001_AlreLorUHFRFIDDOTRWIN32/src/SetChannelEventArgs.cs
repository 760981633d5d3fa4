namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetChannel()イベント
	/// </summary>
	internal class SetChannelEventArgs : DOTREventArgs
	{
	}
}
