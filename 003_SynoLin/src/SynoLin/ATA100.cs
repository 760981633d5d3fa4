/*
 * Reads tags from a serial reader on COMn at 115200 baud. Every 500 ms a background loop opens the
 * port, discards it again when it is closed or CTS is not held, and forgets tags not seen for 3 s.
 * _com_DataReceived assembles binary frames byte by byte in _receiveData, extracts the ID from
 * each valid tag frame and raises OnFindTag only for IDs not already in _tagList. Connect and
 * disconnect events come from the carrier-detect line in _com_PinChanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace SynoLin
{
    public class ATA100 : HandyClass
    {
		const byte STX = 0xBB;
		const byte ETX = 0x7E;
		
		private SerialPort _com;
        int _port;
        bool _connected;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        object _lock = new object();
        /// <summary>
        /// Maps each tag ID hex string to the Environment.TickCount of its last sighting; both
        /// threads use it under _lock.
        /// </summary>
        Hashtable _tagList = new Hashtable();
        /// <summary>
        /// The list is a field, so each instance keeps its own partial-frame buffer and it survives
        /// across DataReceived events.
        /// </summary>
        List<byte> _receiveData = new List<byte>();

        public ATA100() : base()
        {
        }

        public override void Start(int port)
        {
            _port = port;
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void SendIndex(int index)
        {
        }

        public override void SendData(string data)
        {
        }

        public override void Stop()
        {
            if (_liveCheckThread == null)
            {
                return;
            }
            _liveThreadStop = true;
            // Waits at most 5 s, then closes the port and raises OnDisconnected without checking
            // whether a connection existed.
            _liveCheckThread.Join(5000);
            _liveCheckThread = null;
            if (_com != null && _com.IsOpen)
            {
                _com.Close();
            }
            if (_com != null)
            {
                _com.Dispose();
            }
            _com = null;
            OnDisconnected();
        }

        void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        _com = new SerialPort("COM" + _port.ToString());
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }
                    
                    if (!_com.IsOpen)
                    {
                        // Open failures are swallowed; the check below then discards the port, and
                        // the next pass builds a new one.
                        try
                        {
                            _com.Open();
                            Thread.Sleep(500);
                        }
                        catch (Exception)
                        {
                        }
                    }
                    
                    // A port that opens without CTS is also thrown away, so the port is kept only
                    // while CTS is held.
                    if (!_com.IsOpen || !_com.CtsHolding)
                    {
                        _com.Close();
                        _com.Dispose();
                        _com = null;
                    }

                    if (_tagList.Count > 0)
                    {
                        List<string> removeTags = new List<string>();
                        foreach (String key in _tagList.Keys)
                        {
                            // The int difference still gives elapsed milliseconds across
                            // tick-count wraparound, because the arithmetic is unchecked.
                            if ((Environment.TickCount - (int)_tagList[key]) > 3000)
                            {
                                removeTags.Add(key);
                            }
                        }
                        foreach (String key in removeTags)
                        {
                            _tagList.Remove(key);
                        }
                    }
                }

                if (!_liveThreadStop)
                {
                    Thread.Sleep(500);
                }
            }
        }
		
		private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
		{
			if (_com == null)
			{
				return;
			}
			if (e.EventType == SerialPinChange.CDChanged)
			{
				if (_com.CDHolding)
				{
					OnConnected();
				}
				else
				{
					OnDisconnected();
				}
			}
		}
		
		private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
		{
			if (_com == null || _com.BytesToRead == 0)
			{
				return;
			}
			byte[] buff = new byte[1];
			int receiveCount;
			while (true)
			{
				try
				{
					receiveCount = _com.Read(buff,0,1);
				}
				catch
				{
					receiveCount = 0;
				}
				if (receiveCount != 1)
				{
					break;
				}
				// Bytes before a 0xBB start byte are skipped, so the buffer always begins at a
				// frame start.
				if (_receiveData.Count == 0)
				{
					if (buff[0] != STX)
					{
						continue;
					}
				}
				_receiveData.Add(buff[0]);
				// The length byte at index 4 is trusted only once 8 bytes are present; a full
				// frame is 5 header bytes, that many payload bytes and 3 trailing bytes.
				if (_receiveData.Count < (5 + 3))
				{
					continue;
				}
				if (_receiveData.Count < (5 + _receiveData[4] + 3))
				{
					continue;
				}
				// ETX sits third from the end. Example: length 14 gives a 22-byte frame with ETX
				// at index 19.
				if (_receiveData[_receiveData.Count - 1 - 2] != ETX)
				{
					_receiveData.Clear();
				}
				else if (_receiveData[1] != 0x02)		// Not Tag 
				{
					_receiveData.Clear();
				}
				else if (_receiveData[4] < 2)
				{
					_receiveData.Clear();
				}
				else
				{
					// The ID is the payload minus its first two bytes, taken from index 7. With
					// length 14 that is indexes 7 to 18: 12 bytes, or 24 hex characters.
					byte[] uid_data = new byte[_receiveData[4]-2];
					for (int i=0;i<_receiveData[4]-2;i++)
					{
						uid_data[i] = _receiveData[7+i];
					}

					string strtmp = BitConverter.ToString(uid_data).ToUpper().Replace("-","");
					lock (_lock)
					{
						if (_tagList.ContainsKey(strtmp))
						{
							_tagList[strtmp] = Environment.TickCount;
							// Clearing the string marks a repeat sighting, so OnFindTag below
							// fires only for new IDs, and it runs outside the lock.
							strtmp = "";
						}
						else
						{
							_tagList.Add(strtmp, Environment.TickCount);
						}
					}
					if (strtmp.Length > 0)
					{
						OnFindTag(strtmp);
					}
					_receiveData.Clear();
				}
				try
				{
					// Stops once the receive buffer is drained; later bytes arrive in a new event
					// and continue the frame kept in _receiveData.
					if (_com.BytesToRead == 0)
					{
						break;
					}
				}
				catch
				{
					break;
				}
			}
        }
    }
}
