/*
 * Drives a serial tag reader through binary frames at 115200 baud and reports each newly seen tag
 * once until it goes unseen for about 3 seconds. Start(port, pow) stores the power setting and
 * launches liveCheck, which opens the port, sends the first setup command and purges stale tags
 * once a second. Replies arrive through _com_DataReceived, which assembles one frame and hands it
 * to receiveDataHandle under _lock. receiveDataHandle answers each setup reply with a further
 * command and records tag frames in _tagList. SendData builds every outgoing frame from _sendData,
 * so callers fill that list first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;

namespace SynoLin
{
    public class TAKAYA : HandyClass
    {
        #region Fields
        private SerialPort _com = null;
        private int _port;
        private int _pow;

        // Live Check Thread for Polling
        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        private object _lock = new Object();
        private List<byte> _sendData = new List<byte>();
        private List<byte> _receiveData = new List<byte>();
        /// <summary>
        /// Maps a tag's hex string to the Environment.TickCount of its last sighting; only a key
        /// not yet present raises OnFindTag.
        /// </summary>
        private Hashtable _tagList = new Hashtable();
        /// <summary>
        /// Minimum RSSI a tag frame needs to be reported; 0 accepts every reading.
        /// </summary>
        int rssi_filter;
        /// <summary>
        /// Records whether OnConnected was raised, so OnDisconnected fires only once per
        /// connection.
        /// </summary>
        private bool _connected = false;
        #endregion

        #region Constructor
        public TAKAYA()
        {
        }
        #endregion

        public override void Start(int port)
        {
        }
        public override void SendIndex(int index)
        {
        }

        public override void SendData(string data)
        {
        }

        public void Start(int port, int pow)
        {
            _port = port;
            // Stored inverted: pow 20 gives _pow 4, which is later sent as 4 * 10 = 40 in the
            // power command.
            _pow = 24 - pow;

            // Live Check Start
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void Stop()
        {
            // Without a running thread no port was opened, so no disconnect event is raised.
            if (_liveCheckThread == null)
                return;

            // Live Check Thread End
            _liveThreadStop = true;
            // Up to 5 seconds, so liveCheck can finish its current pass and, if the port is still
            // open, send its closing command before the port is closed below.
            _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            // Close Port
            if (_com != null && _com.IsOpen)
                _com.Close();
            if (_com != null)
                _com.Dispose();

            _com = null;

            // Disconnected Event Fire
            if (this._connected)
            {
                this.OnDisconnected();
                this._connected = false;
            }
        }
        #region Public Method : Setting

        /// <summary>
        /// 블루투스 COM 포트 Live Check Thread
        /// </summary>
        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                if (_com == null)
                {
                    // The port name is COM plus the number; RTS and DTR are raised on open, and
                    // reads and writes time out after 500 ms.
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
                    try
                    {
                        _com.Open();

                        // Opening sends command 0x4f with the single payload byte 0x90; only the
                        // 0x90 case in receiveDataHandle sets _connected.
                        _sendData.Clear();
                        _sendData.Add(0x90);
                        SendData(0x4f, 0x01);
                    }
                    catch (Exception e)
                    {
                        string err = e.Message;
                    }
                }

                // The null check covers SendData having already discarded the port after a failed
                // write; a port that would not open is dropped here so the next pass builds a new
                // one.
                if (_com != null && _com.IsOpen == false)
                {
                    _com.Close();
                    _com.Dispose();
                    _com = null;
                    if (this._connected)
                    {
                        this.OnDisconnected();
                        this._connected = false;
                    }
                }
                }

                lock (_lock)
                {
                    // Tags unseen for over 3000 ms are removed, so a tag that comes back after
                    // that raises OnFindTag again; keys are collected first because a Hashtable
                    // cannot change while its keys are enumerated.
                    if (_tagList.Count > 0)
                    {
                        List<string> deleteList = new List<string>();
                        foreach (string tag in _tagList.Keys)
                        {
                            if (Environment.TickCount - (int)_tagList[tag] > 3000)
                            {
                                deleteList.Add(tag);
                            }
                        }

                        foreach (string delete in deleteList)
                        {
                            _tagList.Remove(delete);
                        }
                    }
                }

                if (!_liveThreadStop)
                {
                    Thread.Sleep(1000);
                }
            }

            // Runs once after the loop ends: if the port is still open, it sends command 0x4e with
            // seven payload bytes, the layout used in case 0x33 but with 0x00 in place of 0x65.
            lock (_lock)
            if (_com != null && _com.IsOpen)
            {
                // Stop
                _sendData.Clear();
                _sendData.Add(0x00);
                _sendData.Add(0x00);
                _sendData.Add(0x00);
                _sendData.Add(0x10);
                _sendData.Add(0x00);
                _sendData.Add(0x00);
                _sendData.Add(0x00);
                SendData(0x4e, 0x07);
            }

        }

        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
                return;

            // Carrier detect going low counts as a lost link. The thread then finds the port
            // closed and rebuilds it.
            if (e.EventType == SerialPinChange.CDChanged && _com.CDHolding == false)
            {
                this._com.Close();
                this._connected = false;
                this.OnDisconnected();
            }

        }

        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            if (_com == null || _com.IsOpen == false)
                return;

            // Each outer pass collects one frame, hands it to receiveDataHandle, then starts over
            // on any remaining bytes.
            while (_com != null && _com.IsOpen && _com.BytesToRead > 0)
            {
                this._receiveData.Clear();
                byte[] buffer = new byte[1];
                int len = 0;
                while (_com.BytesToRead > 0)
                {
                    try
                    {
                        // Bytes are read one at a time so the frame can be checked after each
                        // byte.
                        len = _com.Read(buffer, 0, 1);
                    }
                    catch
                    {
                        len = 0;
                    }

                    if (len == 1)
                    {
                        _receiveData.Add(buffer[0]);
                    }
                    // Resyncs on the 0x02 start byte: anything before it is thrown away one byte
                    // at a time.
                    if (_receiveData.Count > 0 && _receiveData[0] != 0x02)
                    {
                        _receiveData.Clear();
                    }
                    // Byte 3 is the payload length, and a whole frame is that plus 7 bytes, e.g.
                    // byte 3 = 0x01 means an 8-byte frame.
                    if (_receiveData.Count > 3 && _receiveData.Count == _receiveData[3] + 7)
                    {
                        break;
                    }

                    // When the buffer runs dry mid-frame, it waits 100 ms for more; if nothing
                    // arrives, the inner loop ends, receiveDataHandle rejects the partial frame,
                    // and the next pass clears it.
                    if (_com.BytesToRead == 0)
                    {
                        //Data loss 를 방어하기 위해
                        Thread.Sleep(100);
                    }
                }
                // receiveDataHandle takes _lock again around tag bookkeeping, which a Monitor lock
                // allows on the same thread.
                lock (_lock) receiveDataHandle();
            }
        }

        private void receiveDataHandle()
        {
            // Only a complete frame, whose length equals byte 3 plus 7, is acted on.
            if (_receiveData.Count <= 3)
                return;
            if (_receiveData.Count != _receiveData[3] + 7)
                return;

            // Byte 2 selects the frame type, and for type 0x30 byte 4 selects the reply; case 0x90
            // sends a payload starting 0x00, case 0x00 one starting 0x43, and case 0x43 one
            // starting 0x33.
            if (_receiveData[2] == 0x30)
            {
                switch (_receiveData[4])
                {
                    case 0x00:
                        _sendData.Clear();
                        _sendData.Add(0x43);

                        _sendData.Add(0x01);

                        _sendData.Add(0x02); //ant flag

                        SendData(0x55, 0x03);
                        break;
                    case 0x43:
                        // Needs reply bytes 9 to 14, which are copied unchanged into the next
                        // command after the power value.
                        if (_receiveData.Count < 15)
                            break;
                        _sendData.Clear();

                        _sendData.Add(0x33);
                        _sendData.Add(0x01);
                        _sendData.Add(0x01);

                        // RF POWER + Attenuation
                        _sendData.Add((byte)((_pow * 10) & 0xFF));
                        // Power goes low byte first: _pow 4 gives 40, sent as 0x28 then 0x00.
                        _sendData.Add((byte)((_pow * 10) >> 8));

                        _sendData.Add(_receiveData[9]);
                        _sendData.Add(_receiveData[10]);
                        _sendData.Add(_receiveData[11]);
                        _sendData.Add(_receiveData[12]);
                        _sendData.Add(_receiveData[13]);
                        _sendData.Add(_receiveData[14]);

                        SendData(0x55, 0x0B);
                        break;
                    case 0x33:
                        _sendData.Clear();
                        _sendData.Add(0x00);
                        _sendData.Add(0x65);
                        _sendData.Add(0x00);

                        _sendData.Add(0x10); //Invntory Mask 04h  stop = 0x10
                        _sendData.Add(0x00); //Target 02h
                        _sendData.Add(0x00); //Ant 0fh
                        _sendData.Add(0x00); //Qs 04h

                        SendData(0x4E, 0x07);
                        break;
                    case 0x90:
                        // Only this reply marks the link as connected, so a port that opens but
                        // never answers raises no OnConnected.
                        this._connected = true;
                        this.OnConnected();
                        _sendData.Clear();
                        _sendData.Add(0x00);
                        SendData(0x4f, 0x01);
                        break;
                }

            }
            else if (_receiveData[2] == 0x6C)
            {
                if (_receiveData.Count > 8 && _receiveData[4] == 0x09)
                {
                    // RSSI is big-endian in bytes 5 and 6, in tenths: 0xFF, 0x9C gives -100, which
                    // is -10.0.
                    float rssi = BitConverter.ToInt16(new Byte[] { _receiveData[6], _receiveData[5] }, 0) / 10.0f;

                    if (rssi_filter == 0 || rssi_filter <= rssi)
                    {
                        String data = "";
                        // Byte 8 minus 2 gives the number of tag bytes from byte 11, bounded by
                        // the frame end; e.g. byte 8 = 14 gives 12 bytes, 24 hex characters.
                        for (int i = 0; i < _receiveData[8] - 2 && 11 + i < _receiveData.Count; i++)
                            data += _receiveData[11 + i].ToString("X2");
                        lock (_lock)
                        {
                            // A known tag only refreshes its timestamp so the purge in liveCheck
                            // keeps it; no event is raised.
                            if (_tagList.ContainsKey(data))
                            {
                                _tagList[data] = Environment.TickCount;
                                return;
                            }
                            else
                            {
                                _tagList.Add(data, Environment.TickCount);
                                OnFindTag(data);
                            }
                        }
                    }
                }
            }
        }

        private void SendData(byte cmd, byte len)
        {
            // Frame layout: 0x02, 0x00, cmd, len, len payload bytes from _sendData, 0x03,
            // checksum, 0x0D, len + 7 bytes in all; _sendData must hold at least len bytes or
            // Array.Copy throws.
            byte[] data = new byte[256];
            byte check_sum = 0;

            data[0] = 0x02;
            data[1] = 0x00;
            data[2] = cmd;
            data[3] = len;

            Array.Copy(_sendData.ToArray(), 0, data, 4, len);

            data[len + 4] = 0x03;
            // The checksum is the byte sum, wrapping at 256, of everything before it: 02 00 4F 01
            // 90 03 sums to 0xE5.
            for (int i = 0; i < len + 5; i++)
                check_sum += data[i];
            data[len + 5] = check_sum;
            data[len + 6] = 0x0d;

            try
            {
                _com.Write(data, 0, len + 7);
            }
            catch (Exception e)
            {
                // A failed write discards the port and sets _com to null, which the next liveCheck
                // pass treats as a port to rebuild.
                try
                {
                    _com.Close();
                    _com.Dispose();
                }
                catch { }
                _com = null;

                if (this._connected)
                {
                    this.OnDisconnected();
                    this._connected = false;
                }
            }
        }
        #endregion
    }
}
