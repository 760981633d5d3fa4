/*
 * Carries the firmware version text from CmdGetVersion with "ver=" removed; it is empty on abort.
 */
using System;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// GetVersion()イベント
	/// </summary>
	internal class VersionEventArgs : DOTREventArgs
	{
		private string _version = string.Empty;
		internal string Version
		{
			get { return this._version; }
			set { this._version = value; }
		}
	}
}
