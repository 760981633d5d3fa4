using System.Diagnostics;

namespace telrivia.pt
{
	/// <summary>
	/// Logging and the analysis of the status byte of a status reply (STX, ID 2 bytes, status, remaining
	/// count 6 bytes, ETX). Status bytes: '0'-'3' offline; 'A'-'E' online, waiting for data; 'G'-'K'
	/// printing; 'M'-'Q' waiting to dispense; 'S'-'W' analysing a job; 'a'-'k' errors ('c' paper end).
	/// </summary>
	public static class Common
	{
		private const int STOP = -1;
		private const int PRINT_ERR = -21;
		private const int ISSUE_PAPER_ERR = -22;

		public static void outputDebugLog(string cls, string method, string msg)
		{
			Debug.WriteLine(cls + "." + method + ": " + msg);
		}

		public static void outputLog(string cls, string method, string msg)
		{
			Trace.WriteLine(cls + "." + method + ": " + msg);
		}

		/// <summary>
		/// 0 when the printer is online and waiting for data, so a job can be sent; -1 while it is
		/// offline or busy; an error code for an error status.
		/// </summary>
		public static int chkPrintTransmissionCondition(byte status)
		{
			if (status >= 'A' && status <= 'D')
			{
				return 0;
			}
			return chkError(status);
		}

		/// <summary>
		/// 0 once the printer is back online and waiting for data, which it is when the job has been
		/// printed; -1 while it is still printing, dispensing or analysing; an error code for an error
		/// status.
		/// </summary>
		public static int chkPrintCompletionCondition(byte status)
		{
			return chkPrintTransmissionCondition(status);
		}

		private static int chkError(byte status)
		{
			if (status >= 'a' && status <= 'z')
			{
				return status == 'c' ? ISSUE_PAPER_ERR : PRINT_ERR;
			}
			return STOP;
		}
	}
}
