namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// ClearMemoryTag()イベント
	/// </summary>
	internal class ClearMemoryTagEventArgs : DOTREventArgs
	{
	}
}
