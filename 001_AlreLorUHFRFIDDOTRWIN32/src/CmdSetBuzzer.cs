/*
 * Sets the buzzer volume with "Br.vol" followed by the volume number and a flush flag, and reports
 * success when a reply line equals the OK message, failure on abort.
 */
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// Beep?を出すかどうか、及びそのボリュームを設定します
	/// </summary>
	internal class CmdSetBuzzer : CommandBase
	{
		/// <summary>
		/// If the volume is left at Unknown, the command carries "-1" as the volume.
		/// </summary>
		private enBuzzerVolume _vol = enBuzzerVolume.Unknown;
		internal enBuzzerVolume BuzzerVolume
		{
			set { this._vol = value; }
		}

		private bool _writeFlushMemory = false;
		internal bool WriteFlushMemory
		{
			set { this._writeFlushMemory = value; }
		}

		/// <summary>
		/// コマンドの作成
		/// </summary>
		/// <returns>コマンド</returns>
		internal override byte[] CreateCommand()
		{
			string command = "Br.vol";
			string vol = ((int)this._vol).ToString();
			// For example, High with WriteFlushMemory set gives "Br.vol,2,1".
			string flush = this._writeFlushMemory?"1":"0";
			command = string.Join(",", command, vol, flush) + NewLine;

			return Encoding.ASCII.GetBytes(command);
		}

		/// <summary>
		/// メッセージの解析
		/// </summary>
		/// <param name="message">解析するメッセージ</param>
		internal override void AnalyzeMessage(string message)
		{
			// A line that merely contains OK does not count; other lines are ignored without an
			// event.
			if (message != CST_MESSAGE_OK)
			{
				return;
			}

			SetVolEventArgs eventArgs = new SetVolEventArgs();
			eventArgs.IsSuccess = true;
			OnCommandEvent(this, eventArgs);
		}

		/// <summary>
		/// コマンドの中止
		/// </summary>
		internal override void AbortCommand()
		{
			// Abort raises the same SetVolEventArgs type with IsSuccess false.
			SetVolEventArgs eventArgs = new SetVolEventArgs();
			eventArgs.IsSuccess = false;
			OnCommandEvent(this, eventArgs);
		}

	}
}
