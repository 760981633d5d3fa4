/*
 * Connects to a handheld through the base class's Wi-Fi path or through a serial port watched by a
 * background thread, using CTS as the link signal. liveCheck creates and opens the port every 3 s
 * when needed and discards it whenever it is closed or CTS is down, so the next pass rebuilds it.
 * The Send methods write code page 932 lines ending in CRLF, on serial only while CTS is held,
 * under the same _lock as the thread and the reader. Every non-empty received line goes unchanged
 * to OnFindTag.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// BHT1281用ハンディクラス
    /// </summary>
    public class BHT1281 : HandyClass
    {
        /// <summary>
        /// Serial port in use; it is null after a discard until the next liveCheck pass.
        /// </summary>
        private SerialPort _com;
        private int _port;


        /// <summary>
        /// Background thread running liveCheck. It is null before Start and after Stop.
        /// </summary>
        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        /// <summary>
        /// Shared by the Send methods, liveCheck, Stop's teardown and each ReadLine.
        /// </summary>
        private object _lock = new object();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public BHT1281()
        {
            DeviceName = "BHT1281";
        }

        /// <summary>
        /// On Wi-Fi this only sets IsStart. Otherwise it stores the port and starts liveCheck once;
        /// a repeat call only updates _port.
        /// </summary>
        public override void Start(int port)
        {
            if (IsWifi)
            {
                IsStart = true;
                return;
            }

            _port = port;
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(this.liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void SendIndex(int index)
        {
            lock (_lock)
            {
                // Example: index 3 sends ">ST3\r\n".
                byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(">ST" + index.ToString() + "\r\n");
                if (IsWifi)
                {
                    wifiWrite(sendBytes);
                    return;
                }

                // Nothing is written, and nothing is reported, when the port is absent, closed or
                // CTS is down.
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        public override void SendData(string data)
        {
            lock (_lock)
            {
                byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(data + "\r\n");
                if (IsWifi)
                {
                    wifiWrite(sendBytes);
                    return;
                }

                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// Builds "tagid,Base64(data1),Base64(data2)" followed by CRLF. The Base64 fields cannot
        /// contain commas, so the receiver can split on them. Example: data1 "ab" becomes "YWI=".
        /// </summary>
        public void SendDataEx(string tagid, string data1, string data2)
        {
            lock (_lock)
            {
                string sdata = "";
                sdata += tagid + ",";

                byte[] sendBytesRaw = System.Text.Encoding.GetEncoding(932).GetBytes(data1);
                sdata += Convert.ToBase64String(sendBytesRaw);
                sdata += ",";
                sendBytesRaw = System.Text.Encoding.GetEncoding(932).GetBytes(data2);
                sdata += Convert.ToBase64String(sendBytesRaw);

                byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(sdata + "\r\n");
                if (IsWifi)
                {
                    wifiWrite(sendBytes);
                    return;
                }

                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// Base64 covers "DD:" plus data, so the line is pure Base64 followed by CRLF. Example:
        /// data "A" sends "REQ6QQ==\r\n".
        /// </summary>
        public void SendDownloadData(string data)
        {
            lock (_lock)
            {
                byte[] sendBytesRaw = System.Text.Encoding.GetEncoding(932).GetBytes("DD:" + data);
                string btext = Convert.ToBase64String(sendBytesRaw);
                byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(btext + "\r\n");
                if (IsWifi)
                {
                    wifiWrite(sendBytes);
                    return;
                }


                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// On Wi-Fi it clears IsStart and disconnects. Otherwise it stops the thread (waiting at
        /// most 5 s) and closes the port under _lock, so the teardown does not overlap a locked
        /// send or ReadLine. It then raises OnDisconnected.
        /// </summary>
        public override void Stop()
        {
            if (IsWifi)
            {
                IsStart = false;
                wifiDisconnect();
                return;
            }

            _liveThreadStop = true;
            if (_liveCheckThread != null)
                _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            lock (_lock)
            {
                if (_com != null && _com.IsOpen)
                    _com.Close();
                if (_com != null)
                    _com.Dispose();
                _com = null;
            }
            OnDisconnected();
        }


        void liveCheck()
        {

            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    // Rechecked inside the lock because Stop may be requested while this thread
                    // waits for _lock. Breaking here avoids opening a port that Stop is about to
                    // close.
                    if (_liveThreadStop)
                        break;
                    if (_com == null)
                    {
                        _com = new System.IO.Ports.SerialPort("COM" + _port.ToString());
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.NewLine = "\n";
                        // With this 25 s timeout, a partial line without "\n" can hold the reader
                        // and _lock for up to that long.
                        _com.ReadTimeout = 25000;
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
                        // A port is kept only while it is open and CTS is held. This path does not
                        // raise OnDisconnected; the pin handler reports CTS loss.
                        if (_com.IsOpen == false || !_com.CtsHolding)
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
        /// Only reports disconnection. Connection is reported by liveCheck after it opens the port
        /// with CTS up.
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
                return;
            if (e.EventType == SerialPinChange.CtsChanged)
            {
                if (!_com.IsOpen || !_com.CtsHolding)
                    OnDisconnected();
            }
        }

        /// <summary>
        /// Reads lines while bytes are pending and forwards each non-empty one unchanged. An error
        /// on one line is swallowed, and the loop rechecks BytesToRead.
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            if (_com == null || !_com.IsOpen)
                return;

            try
            {
                while (_com.BytesToRead > 0)
                {
                    try
                    {
                        string indata;
                        lock (_lock)
                        {
                            indata = _com.ReadLine();
                        }

                        if (indata.Length > 0)
                        {
                            OnFindTag(indata);
                        }
                    }
                    catch { }
                }
            }
            catch { }
        }
    }
}
