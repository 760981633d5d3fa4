/*
 * Carries the attenuation that CmdSetRadioPow sent, reported on success; it is -1 when the command
 * was aborted.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// SetRadioPow()イベント
	/// </summary>
	internal class SetRadioPowEventArgs : DOTREventArgs
	{
		private int _settingDecibel;
		internal int SettingDecibel
		{
			get { return this._settingDecibel; }
			set { this._settingDecibel = value; }
		}
	}
}
