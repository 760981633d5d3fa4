/*
 * Holds the memory bank, word offset, word count and password that CmdWriteTag turns into fields
 * of its W command, each written as a decimal number. The defaults are the EPC bank with every
 * number zero.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
	public class TagAccessParameter
	{
		private enMemoryBank _memoryBank = enMemoryBank.EPC;
		private uint _wordOffset = 0;
		private uint _wordCount = 0;
		private uint _password = 0;

		/// <summary>
		/// メモリバンク
		/// </summary>
		public enMemoryBank MemoryBank
		{
			get { return this._memoryBank; }
			set { this._memoryBank = value; }
		}

		/// <summary>
		/// 先頭アドレス
		/// </summary>
		public uint WordOffset
		{
			get { return this._wordOffset; }
			set { this._wordOffset = value; }
		}

		/// <summary>
		/// データ数
		/// </summary>
		public uint WordCount
		{
			get { return this._wordCount; }
			set { this._wordCount = value; }
		}

		/// <summary>
		/// パスワード
		/// </summary>
		public uint Password
		{
			get { return this._password; }
			set { this._password = value; }
		}
	}
}
