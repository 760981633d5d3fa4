/*
 * Talks to a tag reader over a serial port and turns its replies into tag-found and tag-lost
 * events. Every exchange fills the shared _sendData buffer with a command. SendData then frames it
 * with session ID, reader number, CRC and DLE escaping, and ReceiveData collects the matching
 * reply frame into _receiveData. _lock keeps these exchanges one at a time. MonitorStart launches
 * two background threads: MonitorThread reconnects when needed, polls GetTaglist and tracks when
 * each tag was last seen, while EventThread drains the ReceiveChannel queue and raises the public
 * events. All state is static, so one reader connection is served at a time.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace FenbeLor
{
	/// <summary>
	/// DorlatixHandy의 이벤트 인자입니다.
	/// </summary>
	public class DorlatixHandyEventArgs : EventArgs
	{
		/// <summary>
		/// 이벤트 종류를 나타내는 열거형 정수입니다.
		/// </summary>
		internal enum EventType
		{
			/// <summary>
			/// 연결됨.
			/// </summary>
			CONNECTED = 1,

			/// <summary>
			/// 연결이 끊어짐.
			/// </summary>
			DISCONNECTED = 2,

			/// <summary>
			/// 태그를 찾음.
			/// </summary>
			FINDTAG = 3,

			/// <summary>
			/// 태그가 사라짐.
			/// </summary>
			LOSTTAG = 4
		}

		private EventType _eventType;
		private string _tagID;

		/// <summary>
		/// DorlatixHandyEventArgs 인스턴스를 초기화합니다.
		/// </summary>
		/// <param name="tagID">태그ID를 전달합니다.</param>
		public DorlatixHandyEventArgs(string tagID)
		{
			// Instances built here keep event type 0, which no EventType member has, so
			// EventThread's switch raises nothing for them.
			_tagID = tagID;
		}

		internal DorlatixHandyEventArgs(EventType eventType, string tagID)
		{
			_eventType = eventType;
			_tagID = tagID;
		}

		/// <summary> 태그 ID를 반환합니다. </summary>
		public string TagID
		{
			get
			{
				return _tagID;
			}
		}

		internal EventType EventTypeValue
		{
			get
			{
				return _eventType;
			}
		}
	}

	/// <summary>
	/// TORAYENGINEERING HANDY-POINTⅡ를 표현하는 클래스입니다.
	/// </summary>
	public class DorlatixHandy
	{
		#region 주요 필드

		/// <summary> 수집 방법을 설정합니다. </summary>
		public static ACQUIREMODE AcquireMode = ACQUIREMODE.GLOBALSCROLL;

		/// <summary> 
		/// 수집 방법을 나타내는 열거형 정수입니다.
		/// </summary>
		public enum ACQUIREMODE
		{
			/// <summary> Gscroll 명령을 사용합니다. </summary>
			GLOBALSCROLL = 0,

			/// <summary> Inventory 명령을 사용합니다. </summary>
			INVENTORY = 1
		}

		/// <summary>
		/// Stays empty until Connect reads the version reply, and is reset to empty by Disconnect.
		/// </summary>
		private static string _readerVersion = "";

		/// <summary> 
		/// 리더의 펌웨어 버전을 표현하는 문자열입니다.
		/// </summary>
		public static string ReaderVersion
		{
			get
			{
				return _readerVersion;
			}
		}

		/// <summary>
		/// A frame starts with DLE SOM and ends with DLE EOM; any DLE inside the frame body is sent
		/// doubled so it cannot be mistaken for a delimiter.
		/// </summary>
		private const byte DLE = 16;
		private const byte SOM = 1;
		private const byte EOM = 2;

		/// <summary>
		/// GetTaglist returns this text when there is no open port or the reply is short or
		/// rejected; MonitorThread ignores results equal to it.
		/// </summary>
		private const string BUSY = "Not Ready";
		private const byte ReaderNumber = 0;

		/// <summary>
		/// CRC preload 0xFFFF and the 16-bit polynomial 0x1021 used by MakeCRC.
		/// </summary>
		private const UInt32 CRCPRELOAD = 65535;
		private const UInt32 CRCPOLY = 4129;

		private static System.IO.Ports.SerialPort _com;    //시리얼 객체
		/// <summary>
		/// Shared request and reply buffers, so every command must run under _lock and read its
		/// reply before the next command is built.
		/// </summary>
		private static List<byte> _sendData = new List<byte>();
		private static List<byte> _receiveData = new List<byte>();

		/// <summary>
		/// Incremented before every send and echoed at reply index 2, which lets ReceiveData drop
		/// stale replies.
		/// </summary>
		private static byte _sessionID = 19;

		private static int _comPort;
		private static int _pollingTime;
		private static int _persistTime;
		private static int _rfPower;
		
		/// <summary>
		/// Held by every command exchange; C# lock is reentrant, so GetTaglist can call
		/// IsButtonPushed while already holding it.
		/// </summary>
		private static Object _lock = new Object();

		/// <summary>
		/// Counts consecutive failed receives; three in a row make ReceiveData call Disconnect, and
		/// any complete frame resets it.
		/// </summary>
		private static int _lostCount = 0;

		#endregion

		#region 주요 이벤트 선언

		/// <summary>
		/// 리더가 연결되었을 때 발생합니다.
		/// </summary>
		public static event EventHandler Connected = null;

		/// <summary>
		/// 리더가 분리되었을 때 발생합니다.
		/// </summary>
		public static event EventHandler Disconnected = null;

		/// <summary>
		/// TagID 탐색 시 발생합니다.
		/// </summary>
		public static event DorlatixHandyEventHandler FindTag = null;

		/// <summary>
		/// TagID가 사라졌을 때 발생합니다.
		/// </summary>
		public static event DorlatixHandyEventHandler LostTag = null;

		#endregion

		#region 탐색 관련 멤버

		/// <summary>
		/// Maps each tag ID string to the Environment.TickCount of its last sighting; only
		/// MonitorThread reads or changes it.
		/// </summary>
		private static Hashtable _tagList;
		private static bool _monitorThreadStop = false;
		private static Thread _monitorThread = null;
		private static volatile bool _clearTagList = false;

		/// <summary>
		/// Sole consumer of _eventChannel; null entries carry no event and only wake the thread so
		/// it can check the stop and clear flags.
		/// </summary>
		private static void EventThread()
		{
			while (!_eventThreadStop)
			{
				DorlatixHandyEventArgs e = _eventChannel.takeRequest() as DorlatixHandyEventArgs;
				if (e != null && _clearEvent == false)
				{
					switch (e.EventTypeValue)
					{
						case DorlatixHandyEventArgs.EventType.CONNECTED:
							if (Connected != null) RaiseEvent(Connected, null);
							break;
						case DorlatixHandyEventArgs.EventType.DISCONNECTED:
							if (Disconnected != null) RaiseEvent(Disconnected, null);
							break;
						case DorlatixHandyEventArgs.EventType.FINDTAG:
							if (FindTag != null) RaiseEvent(FindTag, e);
							break;
						case DorlatixHandyEventArgs.EventType.LOSTTAG:
							if (LostTag != null) RaiseEvent(LostTag, e);
							break;
					}
				}

				// Clearing runs here on the consumer thread, so queued events are dropped between
				// dispatches and never while a handler runs.
				if (_clearEvent == true)
				{
					_eventChannel.clearRequest();
					_clearEvent = false;
				}
			}
		}

		/// <summary>
		/// Calls each subscriber separately, passing a fresh object as sender, never the reader
		/// class.
		/// </summary>
		internal static void RaiseEvent(Delegate targetEvent, EventArgs eventArgs)
		{
			object[] e;
			if (eventArgs == null) e = new object[] { new object(), EventArgs.Empty };
			else e = new object[] { new object(), eventArgs };

			foreach (Delegate dele in targetEvent.GetInvocationList())
			{
				// Handlers whose target is a Form are run through Form.Invoke when called off the
				// UI thread, which blocks this thread until the handler finishes; static handlers
				// have no target and are called directly.
				if (dele.Target != null && dele.Target.GetType().IsSubclassOf(typeof(System.Windows.Forms.Form)))
				{
					if (((System.Windows.Forms.Form)dele.Target).InvokeRequired)
					{
						((System.Windows.Forms.Form)dele.Target).Invoke(dele, e);
					}
					else
					{
						dele.DynamicInvoke(e);
					}
				}
				else
				{
					dele.DynamicInvoke(e);
				}

			}
		}

		/// <summary>
		/// 이전까지 읽은 TagID를 삭제하고, 새로 포장되어 들어오는 TagID를 검색합니다.
		/// </summary>
		public static void ClearTagList()
		{
			if (_monitorThread == null) return;
			// Only sets a flag; MonitorThread clears the table at the end of its loop, so current
			// tags vanish without LOSTTAG events and come back as FINDTAG on the next poll.
			_clearTagList = true;
		}

		private static bool _eventThreadStop = false;
		private static Thread _eventThread = null;
		private static volatile bool _clearEvent = false;
		private static ReceiveChannel _eventChannel = new ReceiveChannel();
		/// <summary>
		/// 이전까지의 Event (Connected, Disconnected, FindTag, LostTag)를 지웁니다.
		/// 단 이벤트 처리함수가 작동 중일 때는 목록을 삭제할 수 없습니다.
		/// </summary>
		public static void ClearEvent()
		{
			if (_eventThread == null || _eventThreadStop) return;
			_clearEvent = true;
			// The null entry wakes EventThread if it is waiting on an empty queue, so the flag is
			// seen promptly.
			_eventChannel.putRequest(null);
		}

		/// <summary>
		/// 탐색을 시작합니다.
		/// </summary>
		/// <param name="portNum">포트번호를 표현합니다.</param>
		/// <param name="rfPower">출력전력을 표현합니다.</param>
		/// <param name="pollingTime">탐색 주기값(ms)을 표현합니다.</param>
		/// <param name="persistTime">유지 시간값(ms)을 표현합니다.</param>
		public static void MonitorStart(Int32 portNum, Int32 rfPower, Int32 pollingTime, Int32 persistTime)
		{
			// portNum and persistTime are not checked here; a bad port number makes Connect throw
			// inside MonitorThread, where the exception is swallowed on every cycle.
			if (_monitorThread != null) throw new Exception("Monitor already started.");
			if (rfPower < 0 || rfPower > 255) throw new Exception("Invalid rfPower value.");
			if (pollingTime < 0) throw new Exception("Invalid polling value.");

			_comPort = portNum;
			_rfPower = rfPower;
			_pollingTime = pollingTime;
			_persistTime = persistTime;

			_tagList = new Hashtable();

			// The event thread starts first so the queue already has a consumer when the monitor
			// thread posts CONNECTED or FINDTAG.
			_eventThread = new Thread(EventThread);
			_eventThread.IsBackground = true;
			_eventThreadStop = false;
			_eventThread.Start();

			_monitorThread = new Thread(MonitorThread);
			_monitorThread.IsBackground = true;
			_monitorThreadStop = false;
			_monitorThread.Start();
		}


		/// <summary>
		/// 탐색을 중지합니다.
		/// </summary>
		public static void MonitorStop()
		{
			if (_monitorThread == null) return;
			_monitorThreadStop = true;
			// Zero makes any later Sleep in the loop return at once.
			_pollingTime = 0;
			_eventThreadStop = true;
			// Wakes EventThread so it sees the stop flag instead of waiting forever on an empty
			// queue.
			_eventChannel.putRequest(null);

			// Each join waits at most 5 seconds; the serial port is left open, and only
			// _monitorThread is cleared, so ClearEvent stays a no-op through _eventThreadStop.
			_monitorThread.Join(1000 * 5);
			_eventThread.Join(1000 * 5);
			_monitorThread = null;
		}

		private static void MonitorThread()
		{
			while (!_monitorThreadStop)
			{
				// Reconnects on every cycle while the port is missing or closed, including after
				// ReceiveData's third failure or a Reboot.
				if (_com == null || _com.IsOpen == false)
				{
					try
					{
						Connect(_comPort, _rfPower);
					}
					catch
					{

					}
				}

				if (_com != null && _com.IsOpen == true)
				{
					String strTagIDs = GetTaglist(false);

					// Inventory results end with a comma, so splitting yields an empty last entry,
					// which the length check skips.
					if (strTagIDs.Equals(BUSY) == false && strTagIDs.Length > 0)
					{
						String[] tagIDs = strTagIDs.Split(new char[] { ',' });

						foreach (String tagID in tagIDs)
						{
							if (tagID.Length > 0)
							{
								// A known tag only refreshes its timestamp; a new one is added and
								// reported once with FINDTAG.
								if (_tagList.Contains(tagID))
								{
									_tagList[tagID] = Environment.TickCount;
								}
								else
								{
									_tagList.Add(tagID, Environment.TickCount);
									_eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.FINDTAG, tagID));
								}
							}
						}
					}
				}

				if (_monitorThreadStop == false)
				{
					Thread.Sleep(_pollingTime);
				}

				if (_tagList.Count > 0)
				{
					List<String> strLost = new List<String>();

					foreach (String tagID in _tagList.Keys)
					{
						// TickCount difference in int arithmetic stays correct across wraparound;
						// example: persistTime 3000, last seen at 10000, now 13500 gives 3500 >
						// 3000, so LOSTTAG is queued.
						if (Environment.TickCount - (int)_tagList[tagID] > _persistTime)
						{
							_eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.LOSTTAG, tagID));
							strLost.Add(tagID);

						}
					}

					// Removal happens after the scan because a Hashtable cannot be changed while
					// its Keys are being enumerated.
					foreach (String tagID in strLost)
					{
						_tagList.Remove(tagID);
					}
				}

				if (_clearTagList == true)
				{
					_tagList.Clear();
					_clearTagList = false;
				}
			}
		}
		#endregion

		#region 핸디 단말기 사용을 위한 멤버 필드

		/// <summary>
		/// Locked FIFO queue with an AutoResetEvent; producers are the monitor thread and API
		/// callers, and the consumer is EventThread.
		/// </summary>
		private class ReceiveChannel
		{
			private readonly Queue requestQueue = new Queue();
			private readonly object lockObject = new object();

			private AutoResetEvent autoEvent = new AutoResetEvent(false);

			public void putRequest(DorlatixHandyEventArgs request)
			{
				Monitor.Enter(lockObject);

				try
				{
					requestQueue.Enqueue(request);
				}
				catch
				{

				}
				finally
				{
					Monitor.Exit(lockObject);
				}

				// Several puts may set the event only once, which is enough because takeRequest
				// waits only when the queue is empty.
				autoEvent.Set();
			}

			public DorlatixHandyEventArgs takeRequest()
			{
				if (requestQueue.Count <= 0)
				{
					autoEvent.WaitOne(); // Accounting for preemptive multitasking
				}

				Monitor.Enter(lockObject);

				DorlatixHandyEventArgs request = null;

				try
				{
					// Dequeue on an empty queue throws, for example after clearRequest emptied it;
					// the exception is caught and null is returned, which EventThread treats as a
					// wake-up.
					request = requestQueue.Dequeue() as DorlatixHandyEventArgs;
				}
				catch
				{

				}
				finally
				{
					Monitor.Exit(lockObject);
				}

				return request;
			}

			public void clearRequest()
			{
				lock (lockObject)
				{
					requestQueue.Clear();
				}
			}
		}

		#endregion

		#region 핸디 단말기 사용 함수

		/// <summary>
		/// 핸디 리더를 연결합니다.
		/// </summary>
		/// <param name="portNum">사용하려는 COMPORT 번호를 표현합니다.</param>
		/// <param name="rfPower">출력 타입을 표현합니다.</param>
		/// <returns> 연결 여부에 따른 bool 값을 반환합니다.</returns>
		public static bool Connect(Int32 portNum, Int32 rfPower)
		{
			// Throws on bad arguments or an already open port; if Open fails, the closed port
			// object stays assigned and false is returned.
			if (portNum < 1 || portNum > 16) throw new Exception("Invalid portNum value.");
			if (rfPower < 0 || rfPower > 255) throw new Exception("Invalid rfPower value.");
			if (_com != null && _com.IsOpen == true) throw new Exception("COM port already open.");

			lock (_lock)
			{
				_com = new System.IO.Ports.SerialPort("COM" + portNum.ToString(),
					115200,
					Parity.None,
					8,
					StopBits.One);

				_com.ReadTimeout = 500;
				_com.WriteTimeout = 500;

				_lostCount = 0;

				try
				{
					_com.Open();
				}
				catch (Exception)
				{

				}

				// An open port with the carrier-detect line low is closed and reported as not
				// connected.
				if ((_com.IsOpen == true) && (_com.CDHolding == false))
				{
					_com.Close();
					_com.Dispose();
					_com = null;
					return false;
				}

				if (_com.IsOpen == true)
				{
					_sendData.Clear();
					_sendData.Add(0);
					SendData();
					ReceiveData();

					// The reply to command 0 must be at least 11 bytes; bytes 8 to 10 form the
					// version, e.g. 1, 2, 3 gives "1.2.3".
					if (_receiveData.Count < 11)
					{
						_com.Close();
						_com = null;
						return false;
					}

					_readerVersion = _receiveData[8].ToString("d") + "." +
						_receiveData[9].ToString("d") + "." +
						_receiveData[10].ToString("d");

					// The replies to this command and the next are read but not checked.
					_sendData.Clear();
					_sendData.Add(9);
					_sendData.Add(Convert.ToByte(rfPower));
					SendData();
					ReceiveData();

					_sendData.Clear();
					_sendData.Add(22);
					_sendData.Add(1);
					SendData();
					ReceiveData();

					_eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.CONNECTED, ""));
				}

				// True only after the full handshake, which also queued CONNECTED.
				return _com.IsOpen;
			}
		}

		/// <summary>
		/// 연결 상태를 표현하는 bool 값입니다.
		/// </summary>
		public static bool IsConnect
		{
			get
			{
				return _com == null ? false : _com.IsOpen;
			}
		}

		/// <summary>
		/// TagID를 읽습니다.
		/// force가 false이면, 리더보드에서 버튼이 눌린 상태일 때만 읽습니다.
		/// </summary>
		/// <returns>TagID를 반환합니다.</returns>
		public static String GetTaglist(bool force)
		{
			// Without force, the reader is asked for its button state first and an empty string is
			// returned if it is not pushed.
			if (_com == null || _com.IsOpen == false) return BUSY;

			lock (_lock)
			{
				if (force == false)
				{
					if (IsButtonPushed == false) return "";
				}

				StringBuilder strTaglist = new StringBuilder("");

				if (AcquireMode == ACQUIREMODE.GLOBALSCROLL)
				{
					_sendData.Clear();
					_sendData.Add(62);
					SendData();
					ReceiveData();

					if (_receiveData.Count < 7) return BUSY;

					// Reply index 6 is the status; a nonzero status triggers exactly one resend of
					// the same command.
					if (_receiveData[6] != 0)
					{
						// NACK인 경우, 한 번 더 시도합니다.
						_sendData.Clear();
						_sendData.Add(62);
						SendData();
						ReceiveData();

						if (_receiveData.Count < 7) return BUSY;
					}

					// Status 1 means no tag and returns empty; any other nonzero status returns
					// BUSY.
					if (_receiveData[6] == 1) return "";
					if (_receiveData[6] != 0) return BUSY;

					// Index 8 holds the data length and data starts at index 9.
					int iLen = _receiveData[8];

					if (_receiveData.Count < 9 + iLen)
					{
						if (strTaglist.Length > 0)
							return strTaglist.ToString();
						else
							return BUSY;
					}

					// The first two data bytes are skipped and a space follows every second hex
					// byte; example: length 6 appends bytes 11 to 14 as "AABB CCDD" with no
					// trailing comma.
					for (int i = 2; i < iLen; i++)
					{
						strTaglist.Append(_receiveData[9 + i].ToString("X2"));

						if ((i % 2 == 1) && (i < iLen - 1))
							strTaglist.Append(" ");
					}
				}
				else
				{
					_sendData.Clear();
					_sendData.Add(64);
					_sendData.Add(0);
					_sendData.Add(1);
					_sendData.Add(5);
					_sendData.Add(3);
					_sendData.Add(3);
					_sendData.Add(1);
					_sendData.Add(3);
					SendData();
					ReceiveData();

					if (_receiveData.Count < 6) return BUSY;
					// The first reply must carry 1 at index 5; tag frames follow until one carries
					// 3 there.
					if (_receiveData[5] != 1) return BUSY;

					while (true)
					{
						ReceiveData();

						// An empty or short frame, for example after a receive timeout, ends the
						// loop with whatever was collected, or BUSY if nothing was.
						if (_receiveData.Count < 6)
						{
							if (strTaglist.Length > 0)
								return strTaglist.ToString();
							else
								return BUSY;
						}

						if (_receiveData[5] != 2 && _receiveData[5] != 3) return BUSY;

						// Frames with 2 at index 5 carry one tag; it is kept only when index 6 is
						// 0, then index 8 gives the length and all data bytes are used, so length
						// 4 gives "AABB CCDD,".
						if (_receiveData[5] == 2)
						{
							if (_receiveData.Count < 9) return BUSY;

							if (_receiveData[6] == 0)
							{
								int iLen = _receiveData[8];

								if (_receiveData.Count < 9 + iLen) return BUSY;

								for (int i = 0; i < iLen; i++)
								{
									strTaglist.Append(_receiveData[9 + i].ToString("X2"));

									if ((i % 2 == 1) && (i < iLen - 1))
										strTaglist.Append(" ");
								}

								strTaglist.Append(",");
							}
						}

						if (_receiveData[5] == 3)
						{
							break;
						}
					}
				}

				return strTaglist.ToString();
			}
		}

		/// <summary>
		/// 핸디 리더와의 연결을 종료합니다.
		/// </summary>
		public static void Disconnect()
		{
			// Takes no lock and queues DISCONNECTED even when no port was open; ReceiveData calls
			// it while the caller holds _lock.
			try
			{
				if (_com != null)
				{
					_com.Close();
				}
			}
			catch
			{

			}

			_com = null;

			_eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.DISCONNECTED, ""));

			_readerVersion = "";
		}

		/// <summary>
		/// 밧데리 잔류량을 측정합니다.
		/// </summary>
		/// <returns> 밧데리 잔류량에 따른 전압값을 반환합니다. </returns>
		public static int GetVolt()
		{
			lock (_lock)
			{
				if (_com == null || _com.IsOpen == false) return -1;

				_sendData.Clear();
				_sendData.Add(15);
				_sendData.Add(1);
				SendData();
				ReceiveData();

				if (_receiveData.Count < 8) return -1;

				// Big-endian 16-bit value from reply bytes 6 and 7, e.g. 0x0E and 0x10 give 3600;
				// -1 means no port or a short reply.
				return (_receiveData[6] * 256) + _receiveData[7];
			}
		}

		/// <summary>
		/// 리더를 재시작합니다.
		/// </summary>
		public static void Reboot()
		{
			lock (_lock)
			{
				if (_com == null || _com.IsOpen == false) return;

				_sendData.Clear();
				_sendData.Add(4);
				SendData();
				ReceiveData();

				// Drops the connection right after the reply, so a running MonitorThread
				// reconnects on its next cycle.
				Disconnect();
			}
		}

		/// <summary>
		/// 리더의 버튼이 움직인 상태인지를 확인합니다.
		/// </summary>
		public static bool IsButtonPushed
		{
			get
			{
				lock (_lock)
				{
					if (_com == null || _com.IsOpen == false) return false;

					_sendData.Clear();
					_sendData.Add(6);
					SendData();
					ReceiveData();

					if (_receiveData.Count < 8) return false;

					// A reply of at least 8 bytes with 0 at index 6 counts as pushed; anything
					// else reads as not pushed.
					return _receiveData[6] == 0 ? true : false;
				}
			}
		}

		/// <summary>
		/// 리더UI LED를 흔듭니다.
		/// (약 1초 동안 깜빡입니다.)
		/// </summary>
		public static void LightFlash()
		{
			lock (_lock)
			{
				if (_com == null || _com.IsOpen == false) return;

				// Two commands are sent one after the other, each waiting for its reply.
				_sendData.Clear();
				_sendData.Add(5);
				_sendData.Add(2);
				SendData();
				ReceiveData();

				_sendData.Clear();
				_sendData.Add(5);
				_sendData.Add(0);
				SendData();
				ReceiveData();
			}
		}


		#endregion

		#region 내부 함수

		/// <summary>
		/// 리더에게 패킷을 보냅니다.
		/// </summary>
		private static void SendData()
		{
			// Turns the command bytes in _sendData into a full frame in place: session ID, reader
			// number, payload, CRC, then DLE escaping and the delimiters.
			IncrementSessionID();
			_sendData.Insert(0, ReaderNumber);    //리더 넘버
			_sendData.Insert(0, _sessionID);      //세션 ID

			// The CRC covers session ID, reader number and payload, and escaping comes after so
			// CRC bytes equal to DLE are doubled too; the delimiters are added last so their DLEs
			// stay single.
			MakeCRC();
			CheckEscape();
			_sendData.Insert(0, SOM);   //DLE+SOM  
			_sendData.Insert(0, DLE);
			_sendData.Add(DLE);
			_sendData.Add(EOM);      //DLE+EOM   

			byte[] data = _sendData.ToArray();

			try
			{
				// Write failures are swallowed; the following ReceiveData then times out and
				// counts a lost frame.
				_com.Write(data, 0, data.Length);
			}
			catch
			{

			}
		}

		/// <summary>
		/// 리더로부터 패킷을 읽습니다.
		/// </summary>
		private static void ReceiveData()
		{
			// Reads one byte at a time until DLE EOM; each read waits up to the 500 ms port
			// timeout.
			_receiveData.Clear();

			byte[] buf = new byte[1];
			int DLEflag = 0;
			bool WaitFlag = true;
			int Counter = 0;
			int RetryCount = 0;

			while (WaitFlag)
			{
				if (_com == null || _com.IsOpen == false)
				{
					_receiveData.Clear();
					return;
				}

				try
				{
					RetryCount = _com.Read(buf, 0, 1);
				}
				catch
				{
					RetryCount = 0;
				}

				if (RetryCount == 1)
				{
					Counter = 0;
					_receiveData.Add(buf[0]);

					// A doubled DLE sets and then clears the flag, so escaped data followed by a 2
					// does not end the frame.
					if ((buf[0] == DLE) && (DLEflag == 0))
					{ // Check DLE SOM Start
						DLEflag = 1;
					}
					else if ((buf[0] == EOM) && (DLEflag == 1))
					{ // Check DLE EOM Terminator
						WaitFlag = false;
					}
					else
					{
						DLEflag = 0;
					}
				}
				else
				{
					Counter++;
					// Six empty reads in a row, each adding a 100 ms pause, abandon the frame with
					// an empty buffer.
					Thread.Sleep(100);
					
					if (Counter > 5)
					{
						_lostCount++;
						if (_lostCount >= 3) Disconnect();
						_receiveData.Clear();
						return;
					}
				}

				// A frame shorter than 3 bytes or with another session ID is discarded and reading
				// continues, which skips late replies to earlier commands.
				if (WaitFlag == false)
				{ // Check	Session ID
					if (_receiveData.Count < 3)
					{
						_receiveData.Clear();
						WaitFlag = true;
					}
					else if (_sessionID != _receiveData[2])
					{
						_receiveData.Clear();
						WaitFlag = true;
					}
				}
			}

			// Escapes are removed only after the session check, so a received frame is only
			// unescaped once it is complete.
			RemoveEscape();
			_lostCount = 0;
		}

		/// <summary>
		/// 세션 ID를 갱신합니다.
		/// </summary>
		private static void IncrementSessionID()
		{
			// The byte wraps from 255 to 0, and 0 is skipped, so the ID runs 1 to 255.
			_sessionID++;

			if (_sessionID == 0)
				_sessionID = 1;
		}

		/// <summary>
		/// 이스케이프 문자를 확인합니다.
		/// </summary>
		private static void CheckEscape()
		{
			// Each found DLE gets a second DLE inserted before it and the search resumes past the
			// pair; example: [5,16,7] becomes [5,16,16,7], and the next search starts at index 3
			// and finds none.
			for (int i = 0; i < _sendData.Count; i = _sendData.IndexOf(DLE, i, _sendData.Count - i) + 2)
			{
				if (_sendData.IndexOf(DLE, i, _sendData.Count - i) < 0)
					break;

				_sendData.Insert(_sendData.IndexOf(DLE, i, _sendData.Count - i), DLE);
			}
		}

		/// <summary>
		/// 패킷에 이스케이프 문자가 포함되어있는 경우 이스케이프 문자를 제거합니다.
		/// </summary>
		private static void RemoveEscape()
		{
			// Only a complete frame bounded by DLE SOM and DLE EOM is unescaped; anything else is
			// left as received.
			if (_receiveData.Count < 4) return;

			if (_receiveData[0] != DLE || _receiveData[1] != SOM) return;

			if (_receiveData[_receiveData.Count - 2] != DLE ||
				_receiveData[_receiveData.Count - 1] != EOM) return;


			bool isDLE = false;

			// Each DLE DLE pair collapses to one DLE; the index steps back after removal, and the
			// flag resets so a third DLE starts a new pair.
			for (int i = 0; i < _receiveData.Count; i++)
			{
				if (_receiveData[i] == DLE)
				{
					if (isDLE)
					{
						_receiveData.RemoveAt(i--);
						isDLE = false;
					}
					else
					{
						isDLE = true;
					}
				}
				else
					isDLE = false;
			}
		}

		/// <summary>
		/// 패킷의 CRC Code를 계산합니다.
		/// </summary>
		private static void MakeCRC()
		{
			// Bitwise CRC over the current _sendData bytes, fed most significant bit first into a
			// register preloaded with 0xFFFF.
			UInt32 res = CRCPRELOAD;
			UInt16 chmask;
			int counter = _sendData.Count;

			// calc CRC
			for (; counter > 0; counter--)
			{
				for (chmask = 0x80; chmask > 0; chmask >>= 1)
				{
					res <<= 1;

					// The shift moves the register up and the data bit enters at bit 0; when bit
					// 16 becomes set, the register is XORed with the polynomial.
					if (((_sendData[_sendData.Count - counter]) & chmask) > 0)
						res |= 0x01;
					else
						res &= 0xfffffffe;
					if ((res & 0x10000) > 0)
						res ^= CRCPOLY;
				}
			}

			// Sixteen extra zero-bit shifts push the last data bits through the register before
			// the result is taken.
			for (counter = 0x10; counter > 0; counter--)
			{
				res <<= 1;

				if ((res & 0x10000) > 0)
					res ^= CRCPOLY;
			}

			// Only the low 16 bits are appended, high byte first.
			_sendData.Add(Convert.ToByte((res & 0xff00) >> 8));
			_sendData.Add(Convert.ToByte((res & 0x00ff)));
		}

		#endregion
	}
}
