/*
 * Carries one inventory line: EPC text with optional TIME and RSSI parts, or empty text on abort.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Inventory()イベント
	/// </summary>
	internal class InventoryEventArgs : DOTREventArgs
	{
		private string _epc = string.Empty;
		internal string EPC
		{
			get { return this._epc; }
			set { this._epc = value; }
		}
	}
}
