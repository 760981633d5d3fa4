/*
 * Drives a label printer over a serial port with a request/reply protocol: open configures and
 * opens the port, sendCommand writes bytes and then waits for one reply, and outputLabel runs a
 * whole job on top of these. A job polls status until the printer is ready, sends the label data,
 * waits 500 ms, and then polls until printing completes, tracking progress in grvIntOutputStatus
 * for getOutputStatus. A reply is either a single ACK or NAK, or an STX…ETX frame with the status
 * byte at STATUS_POS. Waits pump window messages through DoEvent, so a stop() call from the UI
 * sets a flag that the send and receive steps consume.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Threading;
using System.IO.Ports;


namespace telrivia.pt
{
	public class PtRs232c
	{
		/// <summary>
		/// Connection settings. open replaces them wholesale, so the constructor defaults matter
		/// only to getParam before the first open.
		/// </summary>
		private PtRs232cParam grvPrpParam;		// RS232Cの設定クラス

		// RS232Cポートシリアルポートクラス	
		private System.IO.Ports.SerialPort grvSrpPort;

		// 印刷状況
		private int grvIntOutputStatus = (int)OUTPUT_STATUS.Waiting;

		// 中止フラグ
		private bool grvBlnStopFlg = false;
		/// <summary>
		/// True for the duration of outputLabel. It turns away a second outputLabel re-entered
		/// through DoEvent, and it makes close refuse to close the port mid-job.
		/// </summary>
		private bool grvBlnPrintingNow = false;

		/// <summary>
		/// Set by the timer callback on a thread-pool thread and polled by the subSockReceive loop.
		/// It is reset to false each time a receive with a positive Timeout starts.
		/// </summary>
		private bool grvBlnTimeout = false;         //受信Timeoutフラグ

		// IContainer インターフェイスから任意のコンテナクラスへのカプセル化されたアクセスを定義します。
		private System.ComponentModel.IContainer components;

		// ログ出力用クラス名
		private const string CLASS_NAME = "PtRs232c";

		// ボーレート
		private const int RS232C_BPS_9600 = 1;
		/// <summary>
		/// These are codes, not rates. open maps 1 to 4 onto 9600, 19200, 38400 and 57600 baud, and
		/// any other code gives PARAMETER_ERR.
		/// </summary>
		private const int RS232C_BPS_19200 = 2;
		private const int RS232C_BPS_38400 = 3;
		private const int RS232C_BPS_57600 = 4;

		// パリティ
		private const int RS232C_PARITY_NONE = 0;
		/// <summary>
		/// open maps parity codes 0 to 2 onto None, Odd and Even; any other code gives
		/// PARAMETER_ERR.
		/// </summary>
		private const int RS232C_PARITY_ODD = 1;
		private const int RS232C_PARITY_EVEN = 2;

		// タイムアウト(ミリ秒)
		private const int RS232C_TIMEOUT_500MS = 500;

		// 受信データ内のステータス位置
		private const int STATUS_POS = 3;

		// 制御コード
		private const byte STX = 0x02;
		/// <summary>
		/// A reply starting with ACK or NAK is complete on its own. A reply starting with STX is a
		/// frame that sockReceive keeps reading until a chunk containing ETX arrives. PT_STATUS_ASK
		/// and PT_ABORT are each sent as a one-byte command.
		/// </summary>
		private const byte ETX = 0x03;
		private const byte PT_STATUS_ASK = 0x05;
		private const byte ACK = 0x06;
		private const byte NAK = 0x15;
		private const byte PT_ABORT = 0x18;

		// open戻り値
		private const int CONNECT_ERR = -1;
		/// <summary>
		/// open returns 0 on success, CONNECT_ERR when the port cannot be (re)opened, and
		/// PARAMETER_ERR for an unknown baud or parity code.
		/// </summary>
		private const int PARAMETER_ERR = -2;

		// 送受信・印刷結果
		private const byte PROCESSING_ERR = 1;
		/// <summary>
		/// Ret codes handed back to callers, where 0 means success. SENDING_TIMEOUT_ERR and
		/// RECEIVING_TIMEOUT_ERR share the value 254. After a successful job, outputLabel returns
		/// the first reply byte in Ret instead.
		/// </summary>
		private const byte PRINT_RESULT_ERR = 21;
		private const byte NOT_CONNECTED_ERR = 252;
		private const byte STOP_REQUEST_ERR = 253;
		private const byte SENDING_TIMEOUT_ERR = 254;
		private const byte RECEIVING_TIMEOUT_ERR = 254;
		private const byte ANOTHER_SENDING_RECEIVING_ERR = 255;

		// ステータス解析結果
		private const int STOP = -1;
		/// <summary>
		/// Compared against the results of Common.chkPrintTransmissionCondition and
		/// chkPrintCompletionCondition. STOP is waited out with a 500 ms pause. Each negative error
		/// code is published through grvIntOutputStatus while status polling continues.
		/// </summary>
		private const int PRINT_ERR = -21;
		private const int ISSUE_PAPER_ERR = -22;
		private const int STAMP_PAPER_ERR = -23;
		private const int FRAME_ERR = -24;
		private const int STRAY_VERTICAL_ERR = -25;
		private const int STRAY_HORIZONTAL_ERR = -26;


		#region "PtRs232c-Constructor"
		/// <summary>
		/// Defaults are baud code 2 (19200), no parity, a 500 ms timeout and an empty port name.
		/// open overwrites all of them with the caller's values.
		/// </summary>
		public PtRs232c()
		{
			grvPrpParam.ComPort = "";
			grvPrpParam.Baudrate = RS232C_BPS_19200;
			grvPrpParam.Parity = RS232C_PARITY_NONE;
			grvPrpParam.Timeout = RS232C_TIMEOUT_500MS;
		}
		#endregion
		#region "PtRs232c-open"
		/// <summary>
		/// Closes any port this instance already has open, then builds a new SerialPort from prpPrm
		/// (8 data bits, one stop bit, 20000-byte write buffer) and opens it. The parameters are
		/// stored before validation, so getParam reflects them even when they are rejected. Any
		/// exception during setup closes and releases whatever was built, and the method returns
		/// CONNECT_ERR.
		/// </summary>
		public int open(PtRs232cParam prpPrm)
		{
			int intRet = 0;

			int intBaud = 0;
			Parity prtParity = Parity.None;
			bool blnPrmChk = true;
			bool blnPrtChk = true;

			Common.outputDebugLog(CLASS_NAME, "open", "====================================開始====================================");

			try
			{
				grvPrpParam = prpPrm;

				switch (grvPrpParam.Baudrate)
				{
					case RS232C_BPS_9600:
						intBaud = 9600;
						break;
					case RS232C_BPS_19200:
						intBaud = 19200;
						break;
					case RS232C_BPS_38400:
						intBaud = 38400;
						break;
					case RS232C_BPS_57600:
						intBaud = 57600;
						break;
					default:
						blnPrmChk = false;
						break;
				}

				switch (grvPrpParam.Parity)
				{
					case RS232C_PARITY_NONE:
						prtParity = Parity.None;
						break;
					case RS232C_PARITY_ODD:
						prtParity = Parity.Odd;
						break;
					case RS232C_PARITY_EVEN:
						prtParity = Parity.Even;
						break;
					default:
						blnPrmChk = false;
						break;
				}

				// If close refuses because a print job is running, blnPrtChk becomes false. open
				// then returns CONNECT_ERR and leaves the existing port untouched.
				if (grvSrpPort != null)
				{
					if (grvSrpPort.IsOpen)
					{
						blnPrtChk = close();
					}
				}

				if (blnPrtChk)
				{
					if (blnPrmChk)
					{
						// Containerクラス
						components = new System.ComponentModel.Container();
						// SerialPortクラス
						grvSrpPort = new System.IO.Ports.SerialPort(components);
						grvSrpPort.PortName = grvPrpParam.ComPort;     // ポート設定
						grvSrpPort.BaudRate = intBaud;  // ﾎﾞｰﾚｰﾄ設定
						grvSrpPort.Parity = prtParity;    // ﾊﾟﾘﾃｨﾋﾞｯﾄ設定
						grvSrpPort.DataBits = 8;           // ﾃﾞｰﾀﾋﾞｯﾄ設定
						grvSrpPort.StopBits = StopBits.One;      // ｽﾄｯﾌﾟﾋﾞｯﾄ設定
						grvSrpPort.WriteBufferSize = 20000;
						Common.outputDebugLog(CLASS_NAME, "open", "COMポート:" + grvSrpPort.PortName);
						Common.outputDebugLog(CLASS_NAME, "open", "ボーレート:" + grvSrpPort.BaudRate);
						Common.outputDebugLog(CLASS_NAME, "open", "パリティ:" + grvPrpParam.Parity);
						Common.outputDebugLog(CLASS_NAME, "open", "データビット:" + grvSrpPort.DataBits);
						Common.outputDebugLog(CLASS_NAME, "open", "ストップビット(:" + grvSrpPort.StopBits);
						Common.outputDebugLog(CLASS_NAME, "open", "送信バッファサイズ:" + grvSrpPort.WriteBufferSize);
						// タイムアウト設定
						if (grvPrpParam.Timeout > 0)
						{
							// Reached only for a positive Timeout. A value of zero or less leaves
							// SerialPort's own default timeouts in place and also disables the
							// receive timer in subSockReceive.
							grvSrpPort.WriteTimeout = grvPrpParam.Timeout;
							grvSrpPort.ReadTimeout = grvPrpParam.Timeout;
							Common.outputDebugLog(CLASS_NAME, "open", "送信タイムアウト設定：" + grvSrpPort.WriteTimeout);
							Common.outputDebugLog(CLASS_NAME, "open", "受信タイムアウト設定：" + grvSrpPort.ReadTimeout);
						}
						// オープン
						grvSrpPort.Open();
						Common.outputDebugLog(CLASS_NAME, "open", "オープン");
					}
					else
					{
						intRet = PARAMETER_ERR;
						Common.outputDebugLog(CLASS_NAME, "open", "パラメータエラー");
					}
				}
				else
				{
					intRet = CONNECT_ERR;
					Common.outputDebugLog(CLASS_NAME, "open", "送受信中のため接続失敗");
				}
			}
			catch (System.InvalidOperationException ex)
			{
				Common.outputLog(CLASS_NAME, "open", "指定したポートは開いています\t" + ex.Message);
				close();
				intRet = CONNECT_ERR;
			}
			catch (System.ArgumentOutOfRangeException ex)
			{
				// This clause must stay ahead of the ArgumentException catch, because
				// ArgumentOutOfRangeException derives from it and the compiler rejects an
				// unreachable catch.
				Common.outputLog(CLASS_NAME, "open", "Openパラメータ異常\t" + ex.Message);
				close();
				intRet = CONNECT_ERR;
			}
			catch (System.ArgumentException ex)
			{
				Common.outputLog(CLASS_NAME, "open", "ポート名不正\t" + ex.Message);
				close();
				intRet = CONNECT_ERR;
			}
			catch (System.UnauthorizedAccessException ex)
			{
				Common.outputLog(CLASS_NAME, "open", "ポートアクセス拒否\t" + ex.Message);
				close();
				intRet = CONNECT_ERR;
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "open", ex.Message);
				close();
				intRet = CONNECT_ERR;
			}
			Common.outputDebugLog(CLASS_NAME, "open", "====================================終了====================================");

			return intRet;
		}
		#endregion

		#region "PtRs232c-getParam"
		/// <summary>
		/// Returns the settings last passed to open, or the constructor defaults if open has not
		/// been called.
		/// </summary>
		public PtRs232cParam getParam()
		{
			Common.outputDebugLog(CLASS_NAME, "getParam", "RS232Cの設定返答");

			return grvPrpParam;
		}
		#endregion

		#region "PtRs232c-outputLabel"
		/// <summary>
		/// Runs one print job. It waits until the printer reports ready, sends bytData, waits 500
		/// ms, then polls until printing completes, moving grvIntOutputStatus from Starting through
		/// LabelOutputing and Printing back to Waiting. On success, Ret is the first byte of the
		/// reply to bytData, and Status and StatusData come from the final status reply. A status
		/// that fails its check gives PRINT_RESULT_ERR, a failed exchange passes its own code
		/// through, and a call made while a job is running gives PROCESSING_ERR.
		/// </summary>
		public PtOutputResult outputLabel(byte[] bytData)
		{
			PtOutputResult structRetPtOutputResult;
			PtReceiveData structRetPtReceiveData;
			byte retPtCmd;
			string tmpBytData;

			// PtOutputResult is a struct, so every field gets a value here before the struct is
			// returned. Ret starts at 255, and StatusData starts as 11 zero bytes so the closing
			// log loop works even when the job fails early.
			structRetPtOutputResult.Ret = 255;
			structRetPtOutputResult.Status = 0;
			structRetPtOutputResult.StatusData = new byte[11];
			structRetPtOutputResult.EPC = "";

			Common.outputDebugLog(CLASS_NAME, "outputLabel", "====================================開始====================================");

			try
			{
				// DoEvent inside the job lets UI events run, so this method can be re-entered. The
				// flag turns such a nested call away instead of letting two jobs interleave on the
				// port.
				if (!grvBlnPrintingNow)
				{
					grvBlnPrintingNow = true;

					Common.outputDebugLog(CLASS_NAME, "outputLabel", "印刷開始");

					// 印刷開始
					grvIntOutputStatus = (int)OUTPUT_STATUS.Starting;
					DoEvent();
					Common.outputDebugLog(CLASS_NAME, "outputLabel", "OutputStatus：" + grvIntOutputStatus);


					// 処理前に状況確認
					structRetPtReceiveData = PtChkPrintTransmissionCondition();
					// PtChkPrintTransmissionCondition returns with Ret 0 once the analysed status
					// is 0 (ready). A failed query, such as a stop request or a timeout, ends its
					// wait with that error code instead.
					if (structRetPtReceiveData.Ret == 0)
					{
						if (Common.chkPrintTransmissionCondition(structRetPtReceiveData.ReceiveData[STATUS_POS]) == 0)
						{
							// 送信、印刷、リトライ中
							grvIntOutputStatus = (int)OUTPUT_STATUS.LabelOutputing;
							DoEvent();
							Common.outputDebugLog(CLASS_NAME, "outputLabel", "OutputStatus：" + grvIntOutputStatus);

							// 印刷コマンド発行
							structRetPtReceiveData = sendCommand(bytData);
							if (structRetPtReceiveData.Ret == 0)
							{
								// Keeps the first byte of the reply to the label data, for example
								// ACK or NAK. It becomes Ret when the job completes normally.
								retPtCmd = structRetPtReceiveData.ReceiveData[0];

								// 送信直後は受付ANKが先に返ってくるので、
								// 実際には印刷されない。
								// 受付してから印刷を開始する為、待ち時間を設定
								DoEventSleep(500);

								// 印刷、リトライ中
								grvIntOutputStatus = (int)OUTPUT_STATUS.Printing;
								DoEvent();
								Common.outputDebugLog(CLASS_NAME, "outputLabel", "OutputStatus：" + grvIntOutputStatus);

								structRetPtReceiveData = PtChkPrintCompletionConditionLabel();
								if (structRetPtReceiveData.Ret == 0)
								{
									if (Common.chkPrintCompletionCondition(structRetPtReceiveData.ReceiveData[STATUS_POS]) == 0)
									{
										structRetPtOutputResult.Ret = retPtCmd;
										structRetPtOutputResult.Status = structRetPtReceiveData.ReceiveData[STATUS_POS];
										structRetPtOutputResult.StatusData = structRetPtReceiveData.ReceiveData;
									}
									else
										// ｴﾗｰ
									{
										structRetPtOutputResult.Ret = PRINT_RESULT_ERR;
										structRetPtOutputResult.Status = structRetPtReceiveData.ReceiveData[STATUS_POS];
										structRetPtOutputResult.StatusData = structRetPtReceiveData.ReceiveData;
									}

									// 印刷状況クリア
									grvIntOutputStatus = (int)OUTPUT_STATUS.Waiting;
									Common.outputDebugLog(CLASS_NAME, "outputLabel", "OutputStatus：" + grvIntOutputStatus);
								}
								else
									// エラー時は結果を返却（中止、タイムアウト）
								{
									// Ret here is the non-zero code from completion polling, such
									// as STOP_REQUEST_ERR after stop() or a timeout code.
									// grvIntOutputStatus keeps its last value on this path.
									structRetPtOutputResult.Ret = structRetPtReceiveData.Ret;
								}
							}
							else
								// エラー時は結果を返却（中止、タイムアウト）
							{
								structRetPtOutputResult.Ret = structRetPtReceiveData.Ret;
							}
						}
						else
						{
							structRetPtOutputResult.Ret = PRINT_RESULT_ERR;
							structRetPtOutputResult.Status = structRetPtReceiveData.ReceiveData[STATUS_POS];
							structRetPtOutputResult.StatusData = structRetPtReceiveData.ReceiveData;
						}
					}
					else
						// エラー時は結果を返却（中止、タイムアウト）
					{
						structRetPtOutputResult.Ret = structRetPtReceiveData.Ret;
					}
					// Cleared on every path through the job, and also in the catch below, so a
					// later outputLabel or close is not blocked.
					grvBlnPrintingNow = false;
					Common.outputDebugLog(CLASS_NAME, "outputLabel", "印刷終了");
				}
				else
				{
					// 処理中
					structRetPtOutputResult.Ret = PROCESSING_ERR;
					Common.outputDebugLog(CLASS_NAME, "outputLabel", "印刷中につき、受付不可");
				}
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "outputLabel", ex.Message);
				structRetPtOutputResult.Ret = ANOTHER_SENDING_RECEIVING_ERR;
				grvBlnPrintingNow = false;
			}

			Common.outputDebugLog(CLASS_NAME, "outputLabel", "戻り値：" + structRetPtOutputResult.Ret);
			Common.outputDebugLog(CLASS_NAME, "outputLabel", "戻り値(ステータス)：" + (char)structRetPtOutputResult.Status);
			// Each status byte is appended as a char, so the debug line shows the printer's reply
			// as text.
			tmpBytData = "";
			for (int intCnt = 0; intCnt < structRetPtOutputResult.StatusData.Length; intCnt++)
			{
				tmpBytData = tmpBytData + (char)structRetPtOutputResult.StatusData[intCnt];
			}
			Common.outputDebugLog(CLASS_NAME, "outputLabel", "戻り値(データ)：" + tmpBytData);
			Common.outputDebugLog(CLASS_NAME, "outputLabel", "====================================終了====================================");

			return structRetPtOutputResult;
		}
		#endregion
		#region "PtRs232c-getOutputStatus"
		/// <summary>
		/// Returns the job progress as an OUTPUT_STATUS value cast to int. The value changes while
		/// outputLabel runs, at each step and on each error status seen during polling.
		/// </summary>
		public int getOutputStatus()
		{
			Common.outputDebugLog(CLASS_NAME, "getOutputStatus", "印刷状況返答");
			return grvIntOutputStatus;
		}
		#endregion
		#region "PtRs232c-stop"
		/// <summary>
		/// Only sets a flag. The next stop check in sockSend or in the receive polling consumes it
		/// and ends that exchange with STOP_REQUEST_ERR. If no exchange is running, the flag stays
		/// set and cancels the next one.
		/// </summary>
		public void stop()
		{
			Common.outputDebugLog(CLASS_NAME, "stop", "送信、受信処理を中止");

			grvBlnStopFlg = true;
		}
		#endregion

		#region "PtRs232c-getPtStatus"
		/// <summary>
		/// Sends the one-byte status query and returns the printer's reply; callers read the status
		/// from ReceiveData[STATUS_POS].
		/// </summary>
		public PtReceiveData getPtStatus()
		{
			byte[] bytCommand = new byte[1];

			bytCommand[0] = PT_STATUS_ASK;

			Common.outputDebugLog(CLASS_NAME, "getPtStatus", "コマンド:" + bytCommand[0]);

			return sendCommand(bytCommand);
		}
		#endregion

		#region "PtRs232c-sendCommand"
		/// <summary>
		/// Writes bytCommand and, if the write succeeds, waits through sockReceive for one complete
		/// reply, whose result replaces the whole return value. It returns NOT_CONNECTED_ERR when
		/// the port is missing or closed. After a send failure it returns the send code with empty
		/// ReceiveData, so callers must check Ret before indexing the data.
		/// </summary>
		public PtReceiveData sendCommand(byte[] bytCommand)
		{
			PtReceiveData structRetPtReceiveData;
			string tmpBytData;

			structRetPtReceiveData.ReceiveLen = 0;
			structRetPtReceiveData.ReceiveData = new byte[0];
			structRetPtReceiveData.Ret = 0;
			Common.outputDebugLog(CLASS_NAME, "sendCommand", "====================================開始====================================");

			try
			{
				if (grvSrpPort != null)
				{
					if (grvSrpPort.IsOpen)
					{
						Common.outputDebugLog(CLASS_NAME, "sendCommand", "送信");
						structRetPtReceiveData.Ret = sockSend(bytCommand);
						if (structRetPtReceiveData.Ret == 0)
						{
							Common.outputDebugLog(CLASS_NAME, "sendCommand", "受信");
							structRetPtReceiveData = sockReceive();
						}
					}
					else
					{
						Common.outputDebugLog(CLASS_NAME, "sendCommand", "未接続につき、受付不可");
						structRetPtReceiveData.Ret = NOT_CONNECTED_ERR;
					}
				}
				else
				{
					Common.outputDebugLog(CLASS_NAME, "sendCommand", "未接続につき、受付不可");
					structRetPtReceiveData.Ret = NOT_CONNECTED_ERR;
				}
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "sendCommand", ex.Message);
				structRetPtReceiveData.Ret = ANOTHER_SENDING_RECEIVING_ERR;
				return structRetPtReceiveData;
			}

			Common.outputDebugLog(CLASS_NAME, "sendCommand", "戻り値：" + structRetPtReceiveData.Ret);
			tmpBytData = "";
			for (int intCnt = 0; intCnt < structRetPtReceiveData.ReceiveLen; intCnt++)
			{
				tmpBytData = tmpBytData + (char)structRetPtReceiveData.ReceiveData[intCnt];
			}
			Common.outputDebugLog(CLASS_NAME, "sendCommand", "戻り値(データ)：" + tmpBytData);
			Common.outputDebugLog(CLASS_NAME, "sendCommand", "====================================終了====================================");

			return structRetPtReceiveData;
		}
		#endregion
		#region "PtRs232c-sendCancel"
		/// <summary>
		/// Sends the one-byte abort command through sendCommand. Like any other command, it waits
		/// for a reply and needs an open port.
		/// </summary>
		public PtReceiveData sendCancel()
		{
			byte[] bytCommand = new byte[1];

			bytCommand[0] = PT_ABORT;

			Common.outputDebugLog(CLASS_NAME, "sendCancel", "コマンド:" + bytCommand[0]);

			return sendCommand(bytCommand);
		}
		#endregion
		#region "PtRs232c-close"
		/// <summary>
		/// Refuses and returns false while a print job is running; otherwise it closes and disposes
		/// the port and its container. An InvalidOperationException is only logged and the method
		/// still returns true, while any other exception returns false.
		/// </summary>
		public bool close()
		{
			bool retBln = true;

			Common.outputDebugLog(CLASS_NAME, "close", "====================================開始====================================");

			try
			{
				if (!grvBlnPrintingNow)
				{
					if (!(grvSrpPort == null))
					{
						Common.outputDebugLog(CLASS_NAME, "close", "ポートクローズ");
						grvSrpPort.Close();
					}

					// Dispose
					if (!(grvSrpPort == null))
					{
						grvSrpPort.Dispose();
						Common.outputDebugLog(CLASS_NAME, "close", "SerialPort解放");
					}
					if (!(components == null))
					{
						components.Dispose();
						Common.outputDebugLog(CLASS_NAME, "close", "System.ComponentModel.IContainer解放");
					}
				}
				else
				{
					Common.outputDebugLog(CLASS_NAME, "close", "印刷中なので、クローズ不可");
					retBln = false;
				}
			}
			catch (System.InvalidOperationException ex)
			{
				Common.outputLog(CLASS_NAME, "close", "ポートが閉じています\t" + ex.Message);
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "close", ex.Message);
				retBln = false;
			}
			Common.outputDebugLog(CLASS_NAME, "close", "====================================終了====================================");

			return retBln;
		}
		#endregion

		#region "PtRs232c-private"
		// 送信処理(SOCKET) ------------------------
		private byte sockSend(byte[] prmBytSendData)
		{
			// Returns 0 when the bytes were written and STOP_REQUEST_ERR when a pending stop() is
			// consumed before writing. A write exceeding WriteTimeout gives SENDING_TIMEOUT_ERR,
			// and other failures give ANOTHER_SENDING_RECEIVING_ERR.
			byte retFlag = 0;				// SEND処理結果(0:正常、それ以外:異常)
			// タイムアウト用のタイマ
			System.Threading.Timer tmrChkTimer = null;

			Common.outputDebugLog(CLASS_NAME, "sockSend", "====================================開始====================================");

			try
			{
				// 処理を中止
				DoEvent();
				if (PtChkStopFlg())
				{
					Common.outputDebugLog(CLASS_NAME, "sockSend", "送信前にユーザより中止受付");
					retFlag = STOP_REQUEST_ERR;
				}
				else
				{
					if (retFlag == 0)
					{
						// Dropping stale bytes from both buffers first means the next reply
						// sockReceive reads belongs to this command and not to an earlier one.
						grvSrpPort.DiscardInBuffer();
						grvSrpPort.DiscardOutBuffer();

						// 送信
						Common.outputDebugLog(CLASS_NAME, "sockSend", "送信開始");
						grvSrpPort.Write(prmBytSendData, 0, prmBytSendData.Length);
						Common.outputDebugLog(CLASS_NAME, "sockSend", "送信完了");
					}
				}
			}
			catch (ArgumentNullException ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", "送信バッファがNULL参照です\t" + ex.Message);
				grvSrpPort.DiscardOutBuffer();
				retFlag = ANOTHER_SENDING_RECEIVING_ERR;
			}
			catch (System.InvalidOperationException ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", "ポートが閉じています\t" + ex.Message);
				retFlag = ANOTHER_SENDING_RECEIVING_ERR;
			}
			catch (System.ArgumentOutOfRangeException ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", "offset、count指定ミス\t" + ex.Message);
				grvSrpPort.DiscardOutBuffer();
				retFlag = ANOTHER_SENDING_RECEIVING_ERR;
			}
			catch (ArgumentException ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", "バッファオーバー\t" + ex.Message);
				grvSrpPort.DiscardOutBuffer();
				retFlag = ANOTHER_SENDING_RECEIVING_ERR;
			}
			catch (TimeoutException ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", "送信タイムアウト発生\t" + ex.Message);
				grvSrpPort.DiscardOutBuffer();
				retFlag = SENDING_TIMEOUT_ERR;
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "sockSend", ex.Message);
				grvSrpPort.DiscardOutBuffer();
				retFlag = ANOTHER_SENDING_RECEIVING_ERR;
			}
			finally
			{
				if (!(tmrChkTimer == null))
				{
					Common.outputDebugLog(CLASS_NAME, "sockSend", "タイマー監視終了");
					tmrChkTimer.Dispose();
				}
			}
			Common.outputDebugLog(CLASS_NAME, "sockSend", "====================================終了====================================");

			return retFlag;
		}

		// 受信処理(SOCKET) ------------------------
		private PtReceiveData subSockReceive()
		{
			// Polls the port every 100 ms and returns as soon as any bytes are waiting, reading
			// exactly the count available at that moment, so one reply may arrive split across
			// several calls. Between polls it checks for a stop request and, when Timeout is
			// positive, for the timer flag. A result with Ret 0 always carries at least one byte.
			PtReceiveData structRetPtReceiveData;
			int intReceiveByte;
			// タイムアウト用のタイマ
			System.Threading.Timer tmrChkTimer = null;

			structRetPtReceiveData.ReceiveLen = 0;
			structRetPtReceiveData.ReceiveData = new byte[0];
			structRetPtReceiveData.Ret = 0;

			Common.outputDebugLog(CLASS_NAME, "subSockReceive", "====================================開始====================================");

			try
			{
				// 受信タイムアウトチェック
				if (grvPrpParam.Timeout > 0)
				{
					grvBlnTimeout = false;
					// One-shot timer: it fires once after Timeout ms (period Infinite) and sets
					// grvBlnTimeout. With the default 500 ms and 100 ms sleeps, about five empty
					// polls pass before the timeout is seen. With Timeout zero or less no timer is
					// made, and the loop waits until data arrives or a stop is requested.
					tmrChkTimer = new System.Threading.Timer(timReceiveTimer, null, grvPrpParam.Timeout, Timeout.Infinite);
					Common.outputDebugLog(CLASS_NAME, "subSockReceive", "タイマーセット：" + grvPrpParam.Timeout);
				}

				do
				{
					DoEventSleep(100);
					intReceiveByte = grvSrpPort.BytesToRead;
					Common.outputDebugLog(CLASS_NAME, "subSockReceive", "受信バイト数：" + intReceiveByte);

					//受信確認
					if (intReceiveByte > 0)
					{
						structRetPtReceiveData.ReceiveLen = intReceiveByte;
						structRetPtReceiveData.ReceiveData = new byte[intReceiveByte];
						for (int intCnt = 0; intCnt < intReceiveByte; intCnt++)
						{
							// The count comes from BytesToRead, so these bytes are already in the
							// receive buffer. Bytes that arrive after the count was taken are left
							// for the next call.
							structRetPtReceiveData.ReceiveData[intCnt] = (byte)grvSrpPort.ReadByte();
							Common.outputDebugLog(CLASS_NAME, "subSockReceive", "受信データ：" + (char)structRetPtReceiveData.ReceiveData[intCnt]);
						}
						break;
					}


					// 処理を中止
					DoEvent();
					if (PtChkStopFlg())
					{
						Common.outputDebugLog(CLASS_NAME, "subSockReceive", "ユーザより中止受付");
						structRetPtReceiveData.Ret = STOP_REQUEST_ERR;
						break;
					}

					// 受信タイムアウト処理
					if (grvPrpParam.Timeout > 0)
					{
						DoEvent();
						if (grvBlnTimeout)
						{
							Common.outputDebugLog(CLASS_NAME, "subSockReceive", "受信ﾀｲﾑｱｳﾄ発生");
							structRetPtReceiveData.Ret = RECEIVING_TIMEOUT_ERR;
							break;
						}
					}
				} while (true);

			}
			catch (System.InvalidOperationException ex)
			{
				Common.outputLog(CLASS_NAME, "subSockReceive", "ポートが閉じています\t" + ex.Message);
				structRetPtReceiveData.Ret = ANOTHER_SENDING_RECEIVING_ERR;
			}
			catch (TimeoutException ex)
			{
				Common.outputLog(CLASS_NAME, "subSockReceive", "受信タイムアウト発生\t" + ex.Message);
				grvSrpPort.DiscardInBuffer();
				structRetPtReceiveData.Ret = RECEIVING_TIMEOUT_ERR;
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "subSockReceive", ex.Message);
				grvSrpPort.DiscardInBuffer();
				structRetPtReceiveData.Ret = ANOTHER_SENDING_RECEIVING_ERR;
			}
			finally
			{
				// Disposing the timer on every exit means it does not fire after this receive has
				// ended.
				if (!(tmrChkTimer == null))
				{
					Common.outputDebugLog(CLASS_NAME, "subSockReceive", "タイマー監視終了");
					tmrChkTimer.Dispose();
				}
			}
			Common.outputDebugLog(CLASS_NAME, "subSockReceive", "====================================終了====================================");

			return structRetPtReceiveData;
		}

		// 受信処理(SOCKET) ------------------------
		private PtReceiveData sockReceive()
		{
			// Assembles one whole reply from subSockReceive chunks. A chunk starting with ACK or
			// NAK is returned as is. A chunk starting with STX is collected together with any
			// further chunks until one containing ETX arrives, and all bytes are then returned as
			// one array. A chunk starting with any other byte is dropped and reading starts over,
			// and an error from subSockReceive ends the read with that code.
			PtReceiveData structRetPtReceiveData, structRetPtReceiveResult;
			ArrayList tmpBytData = new ArrayList();

			structRetPtReceiveData.ReceiveLen = 0;
			structRetPtReceiveData.ReceiveData = new byte[0];
			structRetPtReceiveData.Ret = 0;
			Common.outputDebugLog(CLASS_NAME, "sockReceive", "====================================開始====================================");

			try
			{
				do
				{
					DoEventSleep(100);
					structRetPtReceiveResult = subSockReceive();

					// 受信成功
					if (structRetPtReceiveResult.Ret == 0)
					{
						// 単発受信ACK/NAK
						if (structRetPtReceiveResult.ReceiveData[0] == ACK || structRetPtReceiveResult.ReceiveData[0] == NAK)
						{
							structRetPtReceiveData = structRetPtReceiveResult;
							break;
						}
						// データ印刷応答
						else if (structRetPtReceiveResult.ReceiveData[0] == STX)
						{
							byte intETX = 0x00;
							// 最初の受信で受けたデータ
							for (int intCnt = 0; intCnt < structRetPtReceiveResult.ReceiveLen; intCnt++)
							{
								tmpBytData.Add(structRetPtReceiveResult.ReceiveData[intCnt]);
								if (structRetPtReceiveResult.ReceiveData[intCnt] == ETX)
								{
									intETX = structRetPtReceiveResult.ReceiveData[intCnt];
								}
							}
							// データ応答は分割されて受信する場合があるので、
							// ETX以外のデータ受信ならば、下位関数受信を行う
							while (intETX != ETX)
							{
								// Example: a first chunk of STX and two data bytes has no ETX, so
								// this loop reads again. A second chunk of one data byte and ETX
								// sets intETX, which ends the loop with five bytes collected.
								structRetPtReceiveResult = subSockReceive();

								if (structRetPtReceiveResult.Ret == 0)
								{
									// Reset for each chunk. The loop ends once any byte of the
									// chunk just read is ETX, even if more bytes follow it in that
									// chunk.
									intETX = 0x00;
									// 受信データを一時的に格納
									for (int intCnt = 0; intCnt < structRetPtReceiveResult.ReceiveLen; intCnt++)
									{
										tmpBytData.Add(structRetPtReceiveResult.ReceiveData[intCnt]);
										if (structRetPtReceiveResult.ReceiveData[intCnt] == ETX)
										{
											intETX = structRetPtReceiveResult.ReceiveData[intCnt];
										}
									}
								}
								//エラー時終了
								else
								{
									structRetPtReceiveData = structRetPtReceiveResult;
									break;
								}
							}

							//データ受信終了

							Common.outputDebugLog(CLASS_NAME, "sockReceive", "受信データ完了");
							// Ret is non-zero only when the inner loop broke on an error. In that
							// case the error result set there is returned and the partly collected
							// bytes are dropped.
							if (structRetPtReceiveResult.Ret == 0)
							{
								//受信結果を戻り値にセット
								structRetPtReceiveData.ReceiveLen = tmpBytData.Count;
								structRetPtReceiveData.ReceiveData = new byte[structRetPtReceiveData.ReceiveLen];
								for (int intCnt = 0; intCnt < structRetPtReceiveData.ReceiveLen; intCnt++)
								{
									structRetPtReceiveData.ReceiveData[intCnt] = (byte)tmpBytData[intCnt];
								}
							}
							break;
						}
						else
						{
							// Unexpected first byte: the chunk is discarded and the outer loop
							// waits for the next one.
							Common.outputDebugLog(CLASS_NAME, "sockReceive", "規定外応答:" + structRetPtReceiveResult.ReceiveData[0]);
						}
					}
					else
						// 受信エラー
					{
						structRetPtReceiveData = structRetPtReceiveResult;
						break;
					}
				} while (true);

			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "sockReceive", ex.Message);
				structRetPtReceiveData.Ret = ANOTHER_SENDING_RECEIVING_ERR;
			}
			finally
			{
				tmpBytData.Clear();
			}

			Common.outputDebugLog(CLASS_NAME, "sockReceive", "====================================終了====================================");

			return structRetPtReceiveData;
		}

		// ローカル内で使われるメソッド PC状態確認(送信前) ------------------------
		private PtReceiveData PtChkPrintTransmissionCondition()
		{
			// Queries status repeatedly until Common.chkPrintTransmissionCondition returns 0 or a
			// query fails; -99 only marks that no status has been analysed yet. An error result is
			// published through grvIntOutputStatus and polling continues without an extra pause.
			// STOP sets the status back to Starting and waits 500 ms. A value not listed in the
			// switch also keeps the loop going, and the last reply is returned.
			int retPtState = -99;
			PtReceiveData structRetPtReceiveData;

			Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "====================================開始====================================");

			do
			{
				Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "プリンタ状態確認開始");
				structRetPtReceiveData = getPtStatus();
				Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "プリンタ状態確認完了：" + structRetPtReceiveData.Ret);
				if (structRetPtReceiveData.Ret == 0)
				{
					retPtState = Common.chkPrintTransmissionCondition(structRetPtReceiveData.ReceiveData[STATUS_POS]);
					Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "ステータス解析：" + retPtState);

					switch (retPtState)
					{
						// エラー
						case PRINT_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.PrintError;
							DoEvent();
							break;
						case ISSUE_PAPER_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.IssuePaperError;
							DoEvent();
							break;
						case STAMP_PAPER_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StampPaperError;
							DoEvent();
							break;
						case FRAME_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.FrameError;
							DoEvent();
							break;
						case STRAY_VERTICAL_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StrayVerticalError;
							DoEvent();
							break;
						case STRAY_HORIZONTAL_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StrayHorizontalError;
							DoEvent();
							break;
						// 警告
						case STOP:
							grvIntOutputStatus = (int)OUTPUT_STATUS.Starting;
							DoEventSleep(500);
							break;
						// 正常
						case 0:
							break;
					}
					Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "OutputStatus：" + grvIntOutputStatus);
				}
				else
					// エラー時は確認を中止
				{
					break;
				}
			} while (!(retPtState == 0 || retPtState == -99));
			Common.outputDebugLog(CLASS_NAME, "PtChkPrintTransmissionCondition", "====================================終了====================================");

			return structRetPtReceiveData;
		}

		// ローカル内で使われるメソッド ラベル印刷後の完了状態返答 ------------------------
		private PtReceiveData PtChkPrintCompletionConditionLabel()
		{
			PtReceiveData structRetPtReceiveData;
			// Same polling as PtChkPrintTransmissionCondition, but the status is analysed with
			// Common.chkPrintCompletionCondition. A STOP result keeps the status at Printing while
			// the loop waits 500 ms.
			int retPtState = -99;

			Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "====================================開始====================================");

			do
			{
				Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "プリンタ状態確認開始");
				structRetPtReceiveData = getPtStatus();
				Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "プリンタ状態確認完了：" + structRetPtReceiveData.Ret);
				if (structRetPtReceiveData.Ret == 0)
				{
					retPtState = Common.chkPrintCompletionCondition(structRetPtReceiveData.ReceiveData[STATUS_POS]);
					Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "ステータス解析：" + retPtState);

					switch (retPtState)
					{
						// エラー
						case PRINT_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.PrintError;
							DoEvent();
							break;
						case ISSUE_PAPER_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.IssuePaperError;
							DoEvent();
							break;
						case STAMP_PAPER_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StampPaperError;
							DoEvent();
							break;
						case FRAME_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.FrameError;
							DoEvent();
							break;
						case STRAY_VERTICAL_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StrayVerticalError;
							DoEvent();
							break;
						case STRAY_HORIZONTAL_ERR:
							grvIntOutputStatus = (int)OUTPUT_STATUS.StrayHorizontalError;
							DoEvent();
							break;
						// 警告
						case STOP:
							grvIntOutputStatus = (int)OUTPUT_STATUS.Printing;
							DoEventSleep(500);
							break;
						// 正常
						case 0:
							break;
					}
					Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "OutputStatus：" + grvIntOutputStatus);
				}
				else
					// エラー時は確認を中止
				{
					break;
				}
			} while (!(retPtState == 0 || retPtState == -99));
			Common.outputDebugLog(CLASS_NAME, "PtChkPrintCompletionConditionLabel", "====================================終了====================================");

			return structRetPtReceiveData;
		}

		// ローカル内で使われるメソッド 処理中止チェック ------------------------
		private bool PtChkStopFlg()
		{
			// Consumes the stop request: it returns true once and clears the flag, so one stop()
			// call ends only one exchange.
			bool retPtReturnFlag = false;

			if (grvBlnStopFlg)
			{
				grvBlnStopFlg = false;
				retPtReturnFlag = true;
			}

			return retPtReturnFlag;
		}

		//受信タイムアウトタイマーコールバック
		private void timReceiveTimer(object stateInfo)
		{
			// Runs on a thread-pool thread, not the UI thread. It only sets the flag that
			// subSockReceive polls.
			grvBlnTimeout = true;
		}

		// 処理をイベントに渡す
		private void DoEvent()
		{
			// Processes queued window messages on the calling thread, which is how a stop() or
			// getOutputStatus call from a UI handler runs while this class is waiting. It also
			// lets outputLabel be re-entered, which grvBlnPrintingNow guards against.
			Application.DoEvents();
		}
		// 処理をイベントに渡してから、指定のミリ秒待ち
		private void DoEventSleep(int intMs)
		{
			DoEvent();
			// Sleep blocks the thread, so messages are handled just before each wait and not
			// during it.
			Thread.Sleep(intMs);
		}
		#endregion
	}
}
