/*
 * Carries the channel bit set built by CmdGetChannel; None on abort or when no channel is listed.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetChannel()イベント
	/// </summary>
	internal class ChannelStateEventArgs : DOTREventArgs
	{
		private enChannel _chs;
		internal enChannel Channels
		{
			get { return this._chs; }
			set { this._chs = value; }
		}
	}
}
