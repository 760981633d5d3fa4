/*
 * Carries the maximum output parsed by CmdGetMaxPow; it is -1 when the command was aborted.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetMaxPow()イベント
	/// </summary>
	internal class GetMaxRadioPowEventArgs : DOTREventArgs
	{
		private int _maxPower;

		internal int MaxPower
		{
			get { return this._maxPower; }
			set { this._maxPower = value; }
		}
	}
}
