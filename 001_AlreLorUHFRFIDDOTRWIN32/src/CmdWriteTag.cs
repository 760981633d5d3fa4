/*
 * Writes data to tags with a "W" command built from a TagAccessParameter, the data string, the
 * single-tag and mask flags and a timeout. Each reply line that contains OK and "e=" becomes a
 * WriteTagEventArgs carrying the tag's EPC. AccessParam must be set before CreateCommand runs,
 * because it defaults to null and is read without a null check.
 */
using System;
using System.Linq;
using System.Text;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	/// <summary>
	/// タグの更新
	/// </summary>
	internal class CmdWriteTag : CommandBase
	{
		private TagAccessParameter _accessParam = null;
		internal TagAccessParameter AccessParam
		{
			set { this._accessParam = value; }
		}

		private bool _isSingleTag = false;
		internal bool IsSingleTag
		{
			set { this._isSingleTag = value; }
		}

		private enMaskFlag _maskFlag = enMaskFlag.None;
		internal enMaskFlag MaskFlag
		{
			set { this._maskFlag = value; }
		}

		private uint _timeout = 0;
		internal uint Timeout
		{
			set { this._timeout = value; }
		}

		private string _writeData = string.Empty;
		internal string WriteData
		{
			set { this._writeData = value; }
		}

		/// <summary>
		/// コマンドの作成
		/// </summary>
		/// <returns>コマンド</returns>
		internal override byte[] CreateCommand()
		{
			string command = "W";
			string dataCount = this._accessParam.WordCount.ToString();
			string memoryBank = ((int)this._accessParam.MemoryBank).ToString();
			string offSet = this._accessParam.WordOffset.ToString();
			// The data string is inserted as given, with no encoding and no check against
			// WordCount.
			string dataSet = this._writeData;
			string password = this._accessParam.Password.ToString();
			string singleTagFlag = this._isSingleTag ? "1" : "0";
			string maskFlag = ((int)this._maskFlag).ToString();
			string timeOut = this._timeout.ToString();
			// For example, 2 words at offset 2 of the EPC bank, data "1234ABCD", password 0 and
			// defaults elsewhere give "W,2,1,2,1234ABCD,0,0,0,0".
			command = string.Join(",", command, dataCount, memoryBank, offSet, dataSet, password, singleTagFlag, maskFlag, timeOut) + NewLine;
			return Encoding.ASCII.GetBytes(command);
		}

		/// <summary>
		/// メッセージの解析
		/// </summary>
		/// <param name="message">解析するメッセージ</param>
		internal override void AnalyzeMessage(string message)
		{
			// Bare status lines are skipped before the OK search below, which would otherwise
			// match an exact OK line.
			if (message == CST_MESSAGE_OK ||
				message == CST_MESSAGE_PROMPT)
			{
				return;
			}

			// EPC更新が成功した場合
			if (message.IndexOf(CST_MESSAGE_OK) >= 0)
			{
				// A line lacking OK, or one with OK but no "e=", raises no event.
				int index = message.IndexOf("e=");
				if (index < 0)
				{
					return;
				}
				index += "e=".Length;

				WriteTagEventArgs eventArgs = new WriteTagEventArgs();
				eventArgs.IsSuccess = true;
				// 変更後のタグを取得
				string newMessage = message.Substring(index);
				// The last 4 characters after "e=" are removed, e.g. "e=ABCD1234WXYZ" gives
				// "ABCD1234". A line with a tail shorter than 4 characters is dropped with no event.
				if (newMessage.Length < 4)
				{
					return;
				}
				eventArgs.EPC = newMessage.Substring(0, newMessage.Length - 4);

				OnCommandEvent(this, eventArgs);
			}
		}


		/// <summary>
		/// コマンドの中止
		/// </summary>
		internal override void AbortCommand()
		{
			WriteTagEventArgs eventArgs = new WriteTagEventArgs();
			eventArgs.IsSuccess = false;
			eventArgs.EPC = string.Empty;
			OnCommandEvent(this, eventArgs);
		}
	}
}
