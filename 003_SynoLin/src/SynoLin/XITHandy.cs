/*
 * Exchanges text lines with a handheld on COMn at 115200 baud; lines end in "\n" and text uses
 * code page 932. Every 3 s a background loop opens the port, raises OnConnected when CTS is held,
 * and discards the port when it is closed or CTS is gone. Each received line is passed whole to
 * OnFindTag. The send methods, Stop and the reads all take _lock, so writes, reads and closing the
 * port never overlap.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    public class XITHandy : HandyClass
    {

        private SerialPort _com;
        int _port;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        object _lock = new object();

        public XITHandy() : base()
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
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    // Example: index 7 sends ">ST7\r\n".
                    byte[] buff = Encoding.GetEncoding(932).GetBytes(">ST" + index.ToString() + "\r\n");
                    _com.Write(buff, 0, buff.Length);
                }
            }
        }

        public override void SendData(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {

                    byte[] buff = Encoding.GetEncoding(932).GetBytes(data + "\r\n");
                    _com.Write(buff, 0, buff.Length);
                }
            }
		}
		
		public void SendDataEx(string tagid, string data1, string data2)
		{
			lock (_lock)
			{
				if (_com != null && _com.IsOpen && _com.CtsHolding)
				{
                    // The line is tagid, then data1 and data2, each as Base64 of its code page 932
                    // bytes, separated by commas. Base64 has no commas or line ends, so the
                    // payloads cannot break the line format.
                    string buffStr = tagid + ",";
                    byte[] buff = Encoding.GetEncoding(932).GetBytes(data1);
                    buffStr += Convert.ToBase64String(buff);
                    buffStr += ",";
                    buff = Encoding.GetEncoding(932).GetBytes(data2);
                    buffStr += Convert.ToBase64String(buff);
                    buff = Encoding.GetEncoding(932).GetBytes(buffStr + "\r\n");
                    _com.Write(buff, 0, buff.Length);
                }
			}
		}

        public void SendDownloadData(string data)
        {
            lock (_lock)
            {
                if (_com != null && _com.IsOpen && _com.CtsHolding)
                {
                    // The whole text, prefix included, is Base64-encoded. Example: "A" becomes
                    // "DD:A" and is sent as "REQ6QQ==\r\n".
                    byte[] dataBytes = System.Text.Encoding.GetEncoding(932).GetBytes("DD:" + data);
                    string base64 = Convert.ToBase64String(dataBytes);
                    byte[] buff = System.Text.Encoding.GetEncoding(932).GetBytes(base64 + "\r\n");
                    _com.Write(buff, 0, buff.Length);
                }
            }
        }


        public override void Stop()
        {
            _liveThreadStop = true;
            if (_liveCheckThread != null)
                _liveCheckThread.Join(5000);
            _liveCheckThread = null;
            // Closing under _lock keeps the close from racing a send or a ReadLine.
            lock (_lock)
            {
                if (_com != null && _com.IsOpen)
                {
                    _com.Close();
                }
                if (_com != null)
                {
                    _com.Dispose();
                }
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
                    // A thread left over after Stop gave up waiting finds that _liveCheckThread no
                    // longer refers to it and quits, so a later Start never leaves two loops
                    // running.
                    if (_liveThreadStop || _liveCheckThread != Thread.CurrentThread)
                    {
                        break;
                    }
                    if (_com == null)
                    {
                        _com = new SerialPort("COM" + _port.ToString());
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.NewLine = "\n";
                        _com.ReadTimeout = 25000;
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
                        }
                        catch
                        {
                        }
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
            // Triggered by DSR changes, but the reported state comes from CTS.
            if (e.EventType == SerialPinChange.DsrChanged)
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
                            // ReadLine strips only "\n", so a "\r" sent before it stays in the tag
                            // string. The read can hold _lock for up to the 25 s ReadTimeout, and
                            // sends and the loop wait meanwhile.
                            str = _com.ReadLine();
                        }
                        if (str.Length > 0)
                        {
                            OnFindTag(str);
                        }
                    }
                    catch
                    {
                        // Any read failure, including a timeout, ends this event; remaining bytes
                        // wait for the next one.
                        break;
                    }
                }
            }
            catch
            {
            }
        }

    }
}
