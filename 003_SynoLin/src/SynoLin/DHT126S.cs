/*
 * Links a handheld over a serial port using default settings, except for a CR line ending and 500
 * ms timeouts. liveCheck runs every 3 s to create, open or discard the port; it keeps the port
 * only while CTS is held and raises OnDisconnected when it drops it. Sends go out under _lock and
 * only while CTS is held. Received lines have leading noise stripped before OnFindTag.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// DHT126S用ハンディクラス
    /// </summary>
    public class DHT126S : HandyClass
    {
        private SerialPort _com;
        private int _port;


        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        private object _lock = new object();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public DHT126S()
        {
        }

        public override void Start(int port)
        {
            _port = port;
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(this.liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Writes only the decimal index, with no terminator; 42 is sent as "42".
        /// </summary>
        public override void SendIndex(int index)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    _com.Write(index.ToString());
                }
            }
        }

        /// <summary>
        /// Terminated with a single CR, matching the port's NewLine.
        /// </summary>
        public override void SendData(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(data + "\r");
                    _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }
        /// <summary>
        /// Frames the payload as byte 0x11, then the text's code page 932 bytes written as
        /// uppercase hex digit pairs, then byte 0x12. Example: "AB" is sent as 0x11, "4142", 0x12.
        /// An empty string sends "00" between the markers.
        /// </summary>
        public void SendDataEx(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    byte[] sendBytes;
                    string sendString;
                    List<byte> sendlist = new List<byte>();

                    if (data.Length == 0)
                    {
                        sendString = "00";
                    }
                    else
                    {
                        sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(data);
                        sendString = BitConverter.ToString(sendBytes).Replace("-", "");
                    }
                    sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(sendString);
                    sendlist.Add(0x11);
                    sendlist.AddRange(sendBytes);
                    sendlist.Add(0x12);
                    _com.Write(sendlist.ToArray(), 0, sendlist.Count);
                }
            }
        }

        /// <summary>
        /// Stops the thread (waiting at most 5 s), closes and disposes the port, and raises
        /// OnDisconnected.
        /// </summary>
        public override void Stop()
        {
            _liveThreadStop = true;
            if (_liveCheckThread != null)
                _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            if (_com != null && _com.IsOpen)
                _com.Close();
            if (_com != null)
                _com.Dispose();
            _com = null;
            OnDisconnected();
        }


        /// <summary>
        /// Each pass under _lock creates the port if null and opens it if closed, pausing 200 ms
        /// after Open. It reports OnConnected when the port opens with CTS held. It disposes the
        /// port and reports OnDisconnected when the port is closed or CTS is down.
        /// </summary>
        void liveCheck()
        {

            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        _com = new System.IO.Ports.SerialPort("COM" + _port.ToString());
                        _com.NewLine = "\r";
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    if (_com != null && _com.IsOpen == false)
                    {
                        try
                        {
                            _com.Open();
                            Thread.Sleep(200);
                        }
                        catch { }

                        if (_com != null && _com.IsOpen && _com.CtsHolding)
                            OnConnected();
                    }

                    if (_com != null)
                    {

                        if (_com.IsOpen == false || !_com.CtsHolding)
                        {
                            _com.Close();
                            _com.Dispose();
                            _com = null;
                            OnDisconnected();
                        }
                    }
                }

                if (!_liveThreadStop)
                    Thread.Sleep(3000);
            }
        }

        /// <summary>
        /// Reacts to CD changes only; other pin events are ignored.
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
                return;
            if (e.EventType == SerialPinChange.CDChanged)
            {
                if (_com.CDHolding)
                    OnConnected();
                else
                    OnDisconnected();
            }
        }

        /// <summary>
        /// Skips leading characters outside '!'..'~', as well as '@' and '?', then removes any
        /// remaining CR. Example: "@@?ABC" becomes "ABC". A line made only of such characters
        /// becomes empty and is ignored.
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            SerialPort com = _com;
            if (com == null || !com.IsOpen)
                return;

            // Reads only while more than 3 bytes are pending; a ReadLine timeout is swallowed by
            // the catch.
            while (com.IsOpen && com.BytesToRead > 3)
            {
                try
                {
                    string indata;
                    lock (_lock)
                    {
                        indata = com.ReadLine();
                    }
                    char[] varray = indata.ToCharArray();
                    int i = 0;
                    for (; i < varray.Length; i++)
                    {
                        if ('!' <= varray[i] && varray[i] <= '~' && varray[i] != '@' && varray[i] != '?')
                            break;
                    }
                    indata = indata.Substring(i).Replace("\r","");
                    if (indata.Length > 0)
                        OnFindTag(indata);
                }
                catch { }
            }
        }
    }
}
