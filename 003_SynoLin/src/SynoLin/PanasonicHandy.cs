/*
 * Drives a handheld over a serial port with default settings and 500 ms timeouts, using CD as the
 * link signal. liveCheck creates and opens the port every 3 s and reports OnConnected when it
 * opens with CD held. It drops the port when it is closed or CD is down, and the pin handler
 * reports later CD changes. Sends are written under _lock only while CD is held, and every
 * non-empty received line goes to OnFindTag.
 */
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// パナソニックハンディの操作クラス
    /// </summary>
    public class PanasonicHandy : HandyClass
    {
        private SerialPort _com;
        private int _port;

        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        private object _lock = new object();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public PanasonicHandy()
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
        /// Writes only the decimal index, with no terminator.
        /// </summary>
        public override void SendIndex(int index)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CDHolding)
                {
                    _com.Write(index.ToString());
                }
            }
        }

        /// <summary>
        /// Text plus a single CR, sent as code page 932 bytes.
        /// </summary>
        public override void SendData(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CDHolding)
                {
                    byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(data +"\r");
                    _com.Write(sendBytes,0,sendBytes.Length);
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

        void liveCheck()
        {

            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        // NewLine is not set, so ReadLine splits on the SerialPort default "\n".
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

                        if (_com != null && _com.IsOpen && _com.CDHolding)
                            OnConnected();
                    }

                    if (_com != null)
                    {

                        // Discards the port without raising OnDisconnected; CD loss is reported by
                        // the pin handler.
                        if (_com.IsOpen == false || !_com.CDHolding)
                        {
                            _com.Close();
                            _com.Dispose();
                            _com = null;
                        }
                    }
                }

                if (!_liveThreadStop)
                    Thread.Sleep(3000);
            }
        }

        /// <summary>
        /// CD transitions drive OnConnected/OnDisconnected; other pin events are ignored.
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
        /// Every check and ReadLine takes _lock and rechecks _com, so the loop stops when liveCheck
        /// discards the port between lines. The only exit is the break on a missing or closed port
        /// or no pending bytes; errors on a line are swallowed.
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            lock (_lock)
            {
                if (_com == null || !_com.IsOpen)
                    return;
            }

            while (true)
            {
                try
                {
                    string indata;
                    lock (_lock)
                    {
                        if (_com == null || !_com.IsOpen || _com.BytesToRead <= 0)
                            break;
                        indata = _com.ReadLine();
                    }
                    if (indata.Length > 0)
                        OnFindTag(indata);
                }
                catch { }
            }
        }
    }
}
