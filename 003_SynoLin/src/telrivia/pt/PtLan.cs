using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace telrivia.pt
{
	/// <summary>
	/// Drives one label printer over LAN (TCP), with the status exchange of PtRs232c: ENQ is answered
	/// by a status reply STX ... ETX, and a job sent as STX ... ETX is answered ACK or NAK. The SBPL
	/// template writes ESC as ^; the EPC write is inserted before the job's end (^Z), and after the
	/// label the tag area chosen by readArea (0 EPC, 1 TID, 2 USER) is read back into EPC.
	/// The NDEF data and key for EM4423 tags (encData, encKey) are not sent: no printer command for
	/// them is known here.
	/// </summary>
	public class PtLan
	{
		private PtLanParam grvPrpParam;
		private TcpClient grvTcpClient;
		private bool grvBlnPrintingNow = false;

		private const string CLASS_NAME = "PtLan";
		private const int STATUS_POS = 3;
		private const byte STX = 0x02;
		private const byte ETX = 0x03;
		private const byte PT_STATUS_ASK = 0x05;
		private const byte ACK = 0x06;
		private const byte NAK = 0x15;
		private const string ESC = "\x1B";

		private const int CONNECT_ERR = -1;
		private const byte PROCESSING_ERR = 1;
		private const byte PRINT_RESULT_ERR = 21;
		private const byte NOT_CONNECTED_ERR = 252;
		private const byte RECEIVING_TIMEOUT_ERR = 254;
		private const byte ANOTHER_SENDING_RECEIVING_ERR = 255;
		private const int STOP = -1;

		/// <summary>
		/// Returns 0 once connected, CONNECT_ERR (-1) otherwise.
		/// </summary>
		public int open(PtLanParam prpPrm)
		{
			close();
			grvPrpParam = prpPrm;
			try
			{
				grvTcpClient = new TcpClient();
				if (grvPrpParam.Timeout > 0)
				{
					grvTcpClient.SendTimeout = grvPrpParam.Timeout;
					grvTcpClient.ReceiveTimeout = grvPrpParam.Timeout;
				}
				grvTcpClient.Connect(grvPrpParam.IPaddress, grvPrpParam.Port);
				Common.outputDebugLog(CLASS_NAME, "open", "接続:" + grvPrpParam.IPaddress + ":" + grvPrpParam.Port);
				return 0;
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "open", ex.Message);
				close();
				return CONNECT_ERR;
			}
		}

		/// <summary>
		/// Waits until the printer can take a job, sends the label, waits until it is printed, then
		/// reads the tag back. Ret is the printer's reply to the job (6 = ACK), PRINT_RESULT_ERR (21)
		/// for an error status, and 1 or 252–255 when the exchange itself fails.
		/// </summary>
		public PtOutputResult outputLabel(string sbpl, int readArea, string writeValue, bool isAscii, string encData, string encKey)
		{
			PtOutputResult result;
			result.Ret = ANOTHER_SENDING_RECEIVING_ERR;
			result.Status = 0;
			result.StatusData = new byte[11];
			result.EPC = "";

			if (grvBlnPrintingNow)
			{
				result.Ret = PROCESSING_ERR;
				return result;
			}
			if (grvTcpClient == null || !grvTcpClient.Connected)
			{
				result.Ret = NOT_CONNECTED_ERR;
				return result;
			}

			grvBlnPrintingNow = true;
			try
			{
				byte[] status = waitStatus("outputLabel");
				result.StatusData = status;
				result.Status = status[STATUS_POS];
				if (Common.chkPrintTransmissionCondition(status[STATUS_POS]) != 0)
				{
					result.Ret = PRINT_RESULT_ERR;
					return result;
				}

				string job = sbpl.Replace("^", ESC);
				if (writeValue.Length > 0)
				{
					string hex = isAscii ? BitConverter.ToString(Encoding.ASCII.GetBytes(writeValue)).Replace("-", "") : writeValue;
					int end = job.LastIndexOf(ESC + "Z");
					job = job.Insert(end < 0 ? job.Length : end, ESC + "IP0e:h,epc:" + hex + ";");
				}
				byte retPtCmd = sendCommand(job)[0];

				// The job is acknowledged before it is printed.
				Thread.Sleep(500);
				status = waitStatus("outputLabel");
				result.StatusData = status;
				result.Status = status[STATUS_POS];
				if (Common.chkPrintCompletionCondition(status[STATUS_POS]) != 0)
				{
					result.Ret = PRINT_RESULT_ERR;
				}
				else
				{
					result.Ret = retPtCmd;
					if (retPtCmd == ACK)
					{
						byte[] reply = sendCommand(ESC + "A" + ESC + "IP1,b:" + (readArea + 1) + ";" + ESC + "Z");
						string data = Encoding.ASCII.GetString(reply, 1, Math.Max(0, reply.Length - 2)).Trim();
						result.EPC = data == "EPC_Tag_Err" ? "" : data;
					}
				}
			}
			catch (IOException ex)
			{
				Common.outputLog(CLASS_NAME, "outputLabel", "受信タイムアウト発生\t" + ex.Message);
				result.Ret = RECEIVING_TIMEOUT_ERR;
			}
			catch (Exception ex)
			{
				Common.outputLog(CLASS_NAME, "outputLabel", ex.Message);
				result.Ret = ANOTHER_SENDING_RECEIVING_ERR;
			}
			finally
			{
				grvBlnPrintingNow = false;
			}
			Common.outputDebugLog(CLASS_NAME, "outputLabel", "戻り値：" + result.Ret + " EPC：" + result.EPC);
			return result;
		}

		/// <summary>
		/// Refuses and returns false while a print is running.
		/// </summary>
		public bool close()
		{
			if (grvBlnPrintingNow)
			{
				return false;
			}
			if (grvTcpClient != null)
			{
				grvTcpClient.Close();
				grvTcpClient = null;
			}
			return true;
		}

		/// <summary>
		/// Asks for the status every 500 ms while the printer is offline or busy, and returns the
		/// first other reply. Gives up with an IOException once Timeout has passed.
		/// </summary>
		private byte[] waitStatus(string method)
		{
			int start = Environment.TickCount;
			while (true)
			{
				byte[] status = sendBytes(new byte[] { PT_STATUS_ASK });
				Common.outputDebugLog(CLASS_NAME, method, "ステータス：" + (char)status[STATUS_POS]);
				if (Common.chkPrintTransmissionCondition(status[STATUS_POS]) != STOP)
				{
					return status;
				}
				if (grvPrpParam.Timeout > 0 && Environment.TickCount - start > grvPrpParam.Timeout)
				{
					throw new IOException("status wait timed out");
				}
				Thread.Sleep(500);
			}
		}

		private byte[] sendCommand(string command)
		{
			List<byte> data = new List<byte>();
			data.Add(STX);
			data.AddRange(Encoding.GetEncoding(932).GetBytes(command));
			data.Add(ETX);
			return sendBytes(data.ToArray());
		}

		/// <summary>
		/// Sends the bytes and returns the reply: a single ACK or NAK, or STX ... ETX.
		/// </summary>
		private byte[] sendBytes(byte[] data)
		{
			NetworkStream stream = grvTcpClient.GetStream();
			stream.Write(data, 0, data.Length);

			List<byte> reply = new List<byte>();
			while (true)
			{
				int b = stream.ReadByte();
				if (b < 0)
				{
					throw new IOException("connection closed");
				}
				if (reply.Count == 0 && (b == ACK || b == NAK))
				{
					return new byte[] { (byte)b };
				}
				if (reply.Count > 0 || b == STX)
				{
					reply.Add((byte)b);
				}
				if (b == ETX && reply.Count > 0)
				{
					return reply.ToArray();
				}
			}
		}
	}
}
