/*
 * Drives a TR3 reader on a serial COM port at 19200 baud and reports newly seen tags via
 * OnFindTag. Start launches a live-check thread that runs every 500 ms under _lock. It creates and
 * opens the port, rebuilds it when opening fails or CTS is low, sends a connect frame until a
 * reply sets _connected, and expires tags unseen for _persist ms. Incoming bytes are handled on
 * the port's DataReceived event. That handler assembles frames running from STX to CR, marks the
 * connection, and decodes tag frames into EPC strings. Outgoing frames are built in _sendData, and
 * SendData and MakeSum add the framing and checksum.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace SynoLin
{
    public class TR3 : HandyClass
    {
        /// <summary>
        /// Static, so every TR3 instance shares it. Each send clears it first, and SendData adds
        /// the framing.
        /// </summary>
        static List<byte> _sendData = new List<byte>();
        /// <summary>
        /// Static buffer that holds one partial frame across DataReceived events; it is emptied
        /// only when a complete frame is recognised.
        /// </summary>
        static List<byte> _receiveData = new List<byte>();

        SerialPort _com;
        const byte STX = 0x02;
        const byte ETX = 0x03;

        int _port;

        /// <summary>
        /// Tags unseen for longer than this many milliseconds are dropped; Start sets it to 3000.
        /// </summary>
        int _persist;

        /// <summary>
        /// Set only by a matching reply in _com_DataReceived, and cleared whenever the port is
        /// rebuilt or stopped. While it is false, each pass resends the connect frame.
        /// </summary>
        bool _connected;
        bool _readOK;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        /// <summary>
        /// Serialises the live-check pass with the tag update in the receive handler.
        /// </summary>
        object _lock = new object();

        /// <summary>
        /// Keeps DataReceived events from reading the port at the same time.
        /// </summary>
        object _receiveLock = new object();

        Hashtable _tagList = new Hashtable();

        public TR3()
        {
            
        }

        /// <summary>
        /// The worker is created only once. A repeat call still updates the port number used the
        /// next time the port object is built.
        /// </summary>
        public override void Start(int port)
        {
            _port = port;
            _persist = 3000;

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

        /// <summary>
        /// Waits up to 5 s for the thread, then closes and disposes the port. Nulling it makes the
        /// next Start build a fresh port.
        /// Clearing _connected makes that Start send the connect frame again.
        /// </summary>
        public override void Stop()
        {
            if(_liveCheckThread == null)
            {
                return;
            }

            _liveThreadStop = true;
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
            _connected = false;

            OnDisconnected();
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        _readOK = false;
                        _com = new SerialPort("COM" + _port.ToString());
                        _com.BaudRate = 19200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += _com_DataReceived;
                        _com.PinChanged += _com_PinChanged;
                    }

                    if (!_com.IsOpen)
                    {
                        try
                        {
                            // Open errors are ignored; the check below then discards the port.
                            _com.Open();
                        }
                        catch { }
                    }
                    // A port that is open but has CTS low is treated as having no device. It is
                    // closed, disposed and rebuilt on the next pass, 500 ms later.
                    if (!_com.IsOpen || _com.CtsHolding == false)
                    {
                        _com.Close();
                        _com.Dispose();
                        _com = null;
                        _connected = false;
                    }
                    else
                    {
                        // The connect frame goes out on every pass until the reply is seen.
                        if (!_connected)
                        {
                            _sendData.Clear();
                            _sendData.Add(0x4E);
                            _sendData.Add(0x04);
                            _sendData.Add(0x00);
                            _sendData.Add(0x50);
                            _sendData.Add(0x00);
                            _sendData.Add(0x0C);
                            SendData();
                        }
                    }

                    if (_readOK)
                    {
                        _sendData.Clear();
                        _sendData.Add(0x78);
                        _sendData.Add(0x01);
                        _sendData.Add(0xF0);
                        SendData();
                        _readOK = false;
                    }

                    //清除过期的标签
                    if (_tagList.Count > 0)
                    {
                        List<string> removeTagList = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            if (Environment.TickCount - (int)_tagList[key] > _persist)
                            {
                                removeTagList.Add(key);
                            }
                        }
                        foreach (string key in removeTagList)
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

        /// <summary>
        /// Only carrier-detect changes raise OnConnected or OnDisconnected; other pin changes are
        /// ignored.
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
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
            lock (_receiveLock)
            {
                // Events can arrive after Stop has closed or nulled the port, so such calls return
                // at once.
                if (_com == null || !_com.IsOpen || _com.BytesToRead == 0)
                {
                    return;
                }

                byte[] buf = new byte[1];

                int res = 0;
                while (true)
                {
                    try
                    {
                        // Reads one byte at a time until a read fails or hits the 500 ms
                        // ReadTimeout. Each event therefore drains the port and then blocks for
                        // that timeout.
                        res = _com.Read(buf, 0, 1);
                    }
                    catch
                    {
                        res = 0;
                    }
                    if (res != 1)
                    {
                        break;
                    }

                    // While the buffer is empty, anything but STX is discarded, so a stored frame
                    // always starts with STX.
                    if (_receiveData.Count == 0)
                    {
                        if (buf[0] != STX)
                        {
                            continue;
                        }
                    }

                    _receiveData.Add(buf[0]);
                    // A CR alone does not end a frame, since it can also appear as data or as the
                    // checksum. The frame is accepted only when ETX sits three bytes from the end,
                    // ahead of the sum and the CR.
                    if (buf[0] == 13)
                    {
                        if (_receiveData.Count > 4)
                        {
                            if (_receiveData[_receiveData.Count - 3] == ETX)
                            {
                                // A 7-byte frame with '0' at index 2 and 0x00 at index 3 marks the
                                // reader as connected.
                                if (_receiveData[2] == '0' && _receiveData[3] == 0x00 && _receiveData.Count==7)
                                {
                                    _connected = true;
                                    OnConnected();
                                }

                                // A 15-byte frame with 'd' and 0x08 carries 8 bytes at indices 4
                                // to 11, read in reverse: 01..08 at 4..11 gives
                                // "0807060504030201".
                                if (_receiveData[2] == 'd' && _receiveData[3] == 0x08 && _receiveData.Count == 15)
                                {
                                    byte[] reverse = new byte[8];
                                    for(int i = 0; i < 8; i ++)
                                    {
                                        reverse[i] = _receiveData[11 - i];
                                    }
                                    string epc = BitConverter.ToString(reverse).ToUpper().Replace("-","");
                                    // Takes _lock, so it waits for any live-check pass in
                                    // progress; OnFindTag runs inside the lock.
                                    lock (_lock)
                                    if (_tagList.ContainsKey(epc))
                                    {
                                        _tagList[epc] = Environment.TickCount;
                                    }
                                    else
                                    {
                                        _tagList.Add(epc, Environment.TickCount);
                                        OnFindTag(epc);
                                    }
                                }

                                // Any complete frame, recognised or not, is dropped here so the
                                // next frame starts clean.
                                _receiveData.Clear();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Callers fill _sendData with the payload first. This wraps it as STX, 0x00, payload, ETX,
        /// sum, CR; for example, payload 10 20 becomes 02 00 10 20 03 35 0D. Write errors are
        /// ignored.
        /// </summary>
        private void SendData()
        {
            _sendData.Insert(0, 0x00);
            _sendData.Insert(0, STX);
            _sendData.Add(ETX);
            MakeSum();
            _sendData.Add(0x0D);

            byte[] sendData = _sendData.ToArray();
            try
            {
                _com.Write(sendData, 0, sendData.Length);
            }
            catch { }
        }

        private void MakeSum()
        {
            // The sum covers every byte so far, STX and ETX included, and byte addition wraps
            // modulo 256; for example, 0xF0 + 0x20 gives 0x10.
            byte sum = 0;
            foreach (byte b in _sendData)
            {
                sum += b;
            }
            _sendData.Add(sum);
        }
    }
}
