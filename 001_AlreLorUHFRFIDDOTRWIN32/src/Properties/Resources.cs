/*
 * Holds the Japanese error-message texts as compile-time constants. Two of them carry
 * composite-format placeholders that must be filled before the text is shown.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32.Properties
{
	/// <summary>エラーメッセージ文字列リソース</summary>
	internal static class Resources
	{
		internal const string IDS_ERR_EMPTY_PORTNO = "ポート番号が指定されていません。";

		/// <summary>
		/// {0} takes the port number that already has a reader connected.
		/// </summary>
		internal const string IDS_ERR_MULTICONNECT = "既にポート{0}のリーダに接続しています。";

		internal const string IDS_ERR_READER_NULL = "指定されたポートのリーダが接続されていません。";

		internal const string IDS_ERR_EMPTY_WRITEDATA = "書込みデータが指定されていません。";

		internal const string IDS_ERR_FORMAT_WRITEDATA = "書込みデータが16進数文字列ではありません。";

		internal const string IDS_ERR_NOWORD_WRITEDATA = "書込みデータがWord(2バイト)単位ではありません。";

		internal const string IDS_ERR_NOMATCH_WRITEDATA = "書込みデータのWord数がWordCountと一致しません。";

		internal const string IDS_ERR_VOLUME_UNKNOWN = "ブザー音量Unknownは設定できません。";

		/// <summary>
		/// {0} and {1} take the lower and upper bounds of the allowed range.
		/// </summary>
		internal const string IDS_ERR_PARAM_OUTOFRANGE = "パラメータは{0}～{1}の範囲で指定してください。";
	}
}
