/*
 * Reads tags from a serial reader on COMn at 38400 baud, with lines ending in a carriage return.
 * Every 3 s a background loop opens the port, writes "Si", raises OnConnected when CTS is held,
 * and discards the port when it is closed or CTS drops. Each received line is split on commas,
 * every field after the first is reported through OnFindTag, and then "Si" is written again.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    public class HFPB2 : HandyClass
    {

        private SerialPort _com;
        int _port;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        object _lock = new object();

        public HFPB2() : base()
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
            // Sets the flag even when no thread exists and always raises OnDisconnected, so
            // calling Stop on an unstarted instance still reports a disconnect.
            _liveThreadStop = true;
            if (_liveCheckThread != null)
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
						_com.BaudRate = 38400;
						_com.RtsEnable = true;
						_com.DtrEnable = true;
						_com.NewLine = "\r";
						_com.ReadTimeout = 1000;
						_com.WriteTimeout = 500;
						_com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
						_com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
					}

					if (_com != null && !_com.IsOpen)
					{
						try
						{
							_com.Open();
							Thread.Sleep(200);
                            _com.Write(Encoding.ASCII.GetBytes("Si"), 0, 2);
						}
						catch
						{
						}
						// Raised only on the pass that opens the port; later CTS changes are
						// reported by _com_PinChanged.
						if (_com != null && _com.IsOpen && _com.CtsHolding)
						{
							OnConnected();
						}
					}

					if (_com != null)
					{
						if (!_com.IsOpen || !_com.CtsHolding)
						{
							_com.Close();
							_com.Dispose();
							_com = null;
						}
					}
				}

				if (!_liveThreadStop)
				{
					Thread.Sleep(3000);
				}
			}
		}

		private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
		{
			if (_com == null)
			{
				return;
			}
			if (e.EventType == SerialPinChange.CtsChanged)
			{
				if (_com.CtsHolding)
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
			if (_com == null || !_com.IsOpen)
			{
				return;
			}
			try
			{
				while (_com.BytesToRead > 0)
				{
					try
					{
						string str;
						lock (_lock)
						{
							// Read under _lock so it cannot overlap the loop opening or closing
							// the port; a ReadLine timeout is caught, and reading continues while
							// bytes remain.
							str = _com.ReadLine();
						}
						if (str.Length > 0)
						{
							// Example: "X,AB12,CD34" reports "AB12" and "CD34"; a line with no
							// comma reports nothing.
							string[] tags = str.Split(',');
                            if (tags.Length > 1)
							{
								for (int i=1;i<tags.Length;i++)
								{
									OnFindTag(tags[i]);
								}
							}
						}
					}
					catch
					{
					}
				}
                // Sent after each drained batch, so every response is followed by a new "Si".
                _com.Write(Encoding.ASCII.GetBytes("Si"), 0, 2);
            }
			catch
			{
			}
		}
    }
}
