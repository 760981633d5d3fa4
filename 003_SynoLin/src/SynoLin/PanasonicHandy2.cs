/*
 * Drives a handheld over a serial port. CTS governs the link in liveCheck and the pin handler,
 * while SendData writes only when CD is held. liveCheck creates and opens the port every 3 s and
 * disposes it with OnDisconnected when it is closed or CTS is down. SendData prefixes "GMT" and
 * pauses 150 ms before writing. Received lines are cleaned of leading noise and passed to
 * OnFindTag.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// パナソニックハンディの操作クラス
    /// CF-RB2用
    /// </summary>
    public class PanasonicHandy2 : HandyClass
    {
        private SerialPort _com;
        private int _port;


        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        private object _lock = new object();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public PanasonicHandy2()
        {
        }

        /// <summary>
        /// Stores the port and starts liveCheck once; a repeat call only updates _port.
        /// </summary>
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
        /// Writes the decimal index with no terminator, only while CTS is held.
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
        /// Sent as "GMT" + data + CR; for example, "123" is sent as "GMT123\r". The 150 ms pause
        /// runs inside _lock, so other locked users wait at least that long.
        /// </summary>
        public override void SendData(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CDHolding)
                {
                    byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes("GMT" + data + "\r");
                    Thread.Sleep(150);
                    _com.Write(sendBytes, 0, sendBytes.Length);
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
        /// Each pass under _lock creates the port if null and opens it if closed. It reports
        /// OnConnected when the port opens with CTS held. It disposes the port and reports
        /// OnDisconnected when the port is closed or CTS is down.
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
        /// CTS transitions drive OnConnected/OnDisconnected; other pin events are ignored.
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
                return;

            if (e.EventType == SerialPinChange.CtsChanged)
            {
                if (_com.CtsHolding)
                    OnConnected();
                else
                    OnDisconnected();
            }
        }

        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            if (_com == null || !_com.IsOpen)
                return;

            // The loop stops as soon as canReadLine finds no port, a closed port, or 3 or fewer
            // pending bytes.
            while (canReadLine())
            {
                try
                {
                    string indata;
                    lock (_lock)
                    {
                        indata = _com.ReadLine();
                    }
                    // Skips leading characters outside '!'..'~', as well as '@' and '?', then
                    // removes CRs. Example: " ?X1\r" becomes "X1", and an all-noise line becomes
                    // empty and is ignored.
                    char[] varray = indata.ToCharArray();
                    int i = 0;
                    for (; i < varray.Length; i++)
                    {
                        if ('!' <= varray[i] && varray[i] <= '~' && varray[i] != '@' && varray[i] != '?')
                            break;
                    }
                    indata = indata.Substring(i).Replace("\r", "");
                    if (indata.Length > 0)
                        OnFindTag(indata);
                }
                catch { }
            }
        }

        /// <summary>
        /// Checks existence, open state and pending count under _lock, so the check sees a
        /// consistent _com while liveCheck may be replacing it.
        /// </summary>
        private bool canReadLine()
        {
            lock (_lock)
            {
                return _com != null && _com.IsOpen && _com.BytesToRead > 3;
            }
        }
    }
}
