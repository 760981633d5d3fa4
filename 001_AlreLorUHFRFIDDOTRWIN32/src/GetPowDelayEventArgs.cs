namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// PowDelay()イベント
	/// </summary>
	internal class GetPowDelayEventArgs : DOTREventArgs
	{
		private int _waitSec;

		/// <summary>
		/// 無操作時間
		/// </summary>
		internal int WaitSec
		{
			get { return this._waitSec; }
			set { this._waitSec = value; }
		}
	}
}
