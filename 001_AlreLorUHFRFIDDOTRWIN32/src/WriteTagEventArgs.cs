/*
 * Carries the EPC returned after a tag write; it is empty when the write is aborted.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// WriteTag()イベント
	/// </summary>
	internal class WriteTagEventArgs : DOTREventArgs
	{
		private string _epc = string.Empty;
		internal string EPC
		{
			get { return this._epc; }
			set { this._epc = value; }
		}
	}
}
