/*
 * Drives a serial reader on COMn at 115200 baud using binary frames. Every 500 ms a background
 * loop opens the port and on success raises OnConnected. It then optionally sends a power command
 * with a CRC16 from Phychips.Rcp and starts continuous reading; a port that fails to open is
 * discarded with OnDisconnected. _com_DataReceived picks tag frames out of the byte stream, keys
 * _tagList by each frame's hex and raises OnFindTag for new keys, which the loop removes after 3
 * s. The Send methods write only while the port is open and CTS is held, and they run under _lock
 * so they never interleave with the loop.
 */
using Phychips.Rcp;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// Driver for the MASPRO serial gate reader, with binary frames starting 0xBB. Repeated tags are
    /// suppressed until they have been unseen for 3 s.
    /// </summary>
    public class MASPRO : HandyClass
    {
		private SerialPort _com;
		int _port;

		Thread _liveCheckThread;
		volatile bool _liveThreadStop;
		object _lock = new object();
		Hashtable _tagList = new Hashtable();
		/// <summary>
		/// -1 means Start(int) was called directly, so no power command is sent.
		/// </summary>
		int _pow = -1;

		public MASPRO() : base()
		{
		}

		/// <summary>
		/// Gate start. pow is the index of the settings dialog's power list: 0 is 27 dBm, each step
		/// 1 dB lower.
		/// </summary>
		public void Start(int port, int pow)
		{
			_pow = pow;
			Start(port);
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
			lock(_lock)
			{
				if (_com != null && _com.IsOpen && _com.CtsHolding)
				{
                    // The index goes out as decimal text with no terminator.
                    _com.Write(index.ToString());
				}
			}
		}

        public override void SendData(string data)
		{
			lock (_lock)
			{
				if (_com != null && _com.IsOpen && _com.CtsHolding)
				{
                    // Code page 932 (Shift_JIS) bytes followed by a carriage return.
                    byte[] buff = Encoding.GetEncoding(932).GetBytes(data + "\r");
					_com.Write(buff, 0, buff.Length);
				}
			}
        }

        public void SendDataEx(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    string hexBuf;
                    if (data.Length == 0)
                    {
                        // An empty string is sent as the two characters "00", so the frame still
                        // carries a payload.
                        hexBuf = "00";
                    }
                    else
                    {
                        byte[] buffTmp = Encoding.GetEncoding(932).GetBytes(data);
                        // Example: "AB" becomes the bytes 0x41 0x42 and the text "4142", sent as
                        // 0x11 '4' '1' '4' '2' 0x12.
                        hexBuf = BitConverter.ToString(buffTmp).Replace("-", "");
                    }
                    byte[] buff = Encoding.GetEncoding(932).GetBytes(hexBuf);
                    List<byte> buffList = new List<byte>();
                    buffList.Add(0x11);
                    buffList.AddRange(buff);
                    buffList.Add(0x12);
                    _com.Write(buffList.ToArray(), 0, buffList.Count);
                }
            }

        }

        public override void Stop()
		{
			// The gate group is stopped at shutdown and suspend even when it was never started.
			if (_liveCheckThread == null)
			{
				return;
			}
			_liveThreadStop = true;
			if (_liveCheckThread != null)
			{
				_liveCheckThread.Join(5000);
			}
			_liveCheckThread = null;
			if (_com != null && _com.IsOpen)
			{
                // Written only while the port is still open, just before it is closed.
                byte[] stopAutoRead = { 0xBB, 0x00, 0x37, 0x00, 0x00, 0x7E, 0xF3, 0x91 };
                _com.Write(stopAutoRead, 0, stopAutoRead.Length);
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
                        _com.NewLine = "\r";
						_com.ReadTimeout = 500;
						_com.WriteTimeout = 500;
						_com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
						_com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                        _com.BaudRate = 115200;
						_com.RtsEnable = true;
						_com.DtrEnable = true;
                    }

					if (_com != null && !_com.IsOpen)
					{
						try
						{
							_com.Open();
							Thread.Sleep(200);
						}
						catch
						{
						}
						if (_com != null && _com.IsOpen)
						{
							OnConnected();
							if (_pow >= 0)
							{
								// Set power, in units of 0.1 dBm, before reading starts.
								int power = (27 - _pow) * 10;
								// Example: pow 2 gives power 250, carried as the bytes 0x00 and
								// 0xFA.
								byte[] setPower = { 0xBB, 0x00, 0x16, 0x00, 0x02, (byte)(power >> 8), (byte)power, 0x7E };
								// The CRC covers the whole command array and is sent high byte
								// first, straight after it.
								ushort crc = CRCCalculator.Cal_CRC16(setPower);
								_com.Write(setPower, 0, setPower.Length);
								_com.Write(new byte[] { (byte)(crc >> 8), (byte)crc }, 0, 2);
							}
                            byte[] startAutoRead = { 0xBB, 0x00, 0x36, 0x00, 0x05, 0x02, 0x00, 0x00, 0x00, 0x00, 0x7E, 0x22, 0x0D };
                            _com.Write(startAutoRead, 0, startAutoRead.Length);
						}
					}

					// Only a port that failed to open is discarded here, and CTS is not checked,
					// so OnDisconnected repeats on every pass while the port cannot be opened.
					if (_com != null && !_com.IsOpen)
					{
						_com.Close();
						_com.Dispose();
						_com = null;
						OnDisconnected();
					}

					if (_tagList.Count > 0)
					{
						List<string> removeTags = new List<string>();
						foreach(String key in _tagList.Keys)
						{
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
			// buff and count are locals, so each event starts a fresh search for a 0xBB byte.
			byte[] buff = new byte[128];
			byte c;
			int count = 0;
			int tagLength = 0;

			if (_com == null || !_com.IsOpen)
			{
				return;
			}

			if (_liveThreadStop)
			{
				return;
			}
			while (true)
			{
				try
				{
					// ReadByte waits up to the 500 ms ReadTimeout, and a timeout ends the event.
					c = (byte)_com.ReadByte();
				}
				catch (TimeoutException)
				{
					break;
				}
				if (count == 0)
				{
					if (c != 0xBB)
					{
						continue;
					}
					buff[count++] = c;
					continue;
				}
				buff[count++] = c;
				if (count == 5)
				{
					// Two-byte big-endian payload length. A frame is 5 header bytes, the payload
					// and 3 trailing bytes, and any frame longer than the 128-byte buffer is
					// dropped.
					tagLength = buff[3] * 256 + buff[4];
					if (tagLength + 2 + 3 + 3 > buff.Length)
					{
						count = 0;
						tagLength = 0;
						if (_com.BytesToRead == 0)
						{
							break;
						}
						continue;
					}
				}
				else if (count == tagLength + 2 + 3 + 3)
				{
					// Only frames with 0x02 and 0x22 at indexes 1 and 2 and at least 10 bytes
					// count as tag reports.
					if (buff[1] == 0x02 && buff[2] == 0x22 && count >= 10)
					{
						lock (_lock)
						{
							string tagStr = BitConverter.ToString(buff, 0, count).ToUpper().Replace("-", "");
							if (_tagList.ContainsKey(tagStr))
							{
                                _tagList[tagStr] = Environment.TickCount;
                            }
							else
							{
                                _tagList.Add(tagStr, Environment.TickCount);
                                // Drops the first 7 and last 3 bytes of the frame's hex. Example:
                                // payload length 17 gives a 25-byte frame, or 50 hex characters,
                                // and a 30-character ID.
                                OnFindTag(tagStr.Substring(14,tagStr.Length - 20));
                            }
						}
					}
                    count = 0;
					tagLength = 0;
					if (_com.BytesToRead == 0)
					{
						break;
					}
				}
			}
		}
    }
}
