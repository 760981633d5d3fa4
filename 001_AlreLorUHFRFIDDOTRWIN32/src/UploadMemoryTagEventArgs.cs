/*
 * Carries one uploaded tag line as text; it is empty when the upload command is aborted.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// readTagsMemory()イベント
	/// </summary>
	internal class UploadMemoryTagEventArgs : DOTREventArgs
	{
		private string _data = string.Empty;
		internal string Data
		{
			get { return this._data; }
			set { this._data = value; }
		}
	}
}
