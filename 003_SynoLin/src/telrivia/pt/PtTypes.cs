namespace telrivia.pt
{
	/// <summary>
	/// RS232Cの設定。Baudrate: 1=9600, 2=19200, 3=38400, 4=57600; Parity: 0=none, 1=odd, 2=even;
	/// Timeout in ms.
	/// </summary>
	public struct PtRs232cParam
	{
		public string ComPort;
		public int Baudrate;
		public int Parity;
		public int Timeout;
	}

	/// <summary>
	/// LANの設定。Timeout in ms for each exchange.
	/// </summary>
	public struct PtLanParam
	{
		public string IPaddress;
		public int Port;
		public int Timeout;
	}

	/// <summary>
	/// One reply from the printer, and the result code of the exchange (0 = received).
	/// </summary>
	public struct PtReceiveData
	{
		public int ReceiveLen;
		public byte[] ReceiveData;
		public byte Ret;
	}

	/// <summary>
	/// Result of one label: Ret 6 (ACK) is success; Status and StatusData are the last status reply;
	/// EPC is the data read back from the tag.
	/// </summary>
	public struct PtOutputResult
	{
		public byte Ret;
		public byte Status;
		public byte[] StatusData;
		public string EPC;
	}

	/// <summary>
	/// 印刷状況
	/// </summary>
	public enum OUTPUT_STATUS
	{
		Waiting,
		Starting,
		LabelOutputing,
		Printing,
		PrintError,
		IssuePaperError,
		StampPaperError,
		FrameError,
		StrayVerticalError,
		StrayHorizontalError
	}
}
