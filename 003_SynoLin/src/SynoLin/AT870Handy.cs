/*
 * Connects to a handheld device either through the base class's Wi-Fi path or through a serial COM
 * port that a background thread keeps alive. Start launches liveCheck, which on each pass creates,
 * opens or discards the port under _lock. On the isZennolioAP link, liveCheck also drains _queue:
 * it sends each item as a Base64 line with a CRC and waits for OK or NG. The Send methods encode
 * text in code page 932, append CRLF and write under the same lock, so a send does not overlap the
 * thread's own locked writes and reads. _com_DataReceived turns incoming lines into connection
 * changes and OnFindTag calls, and it stays out of the way while _ddActive marks a download
 * exchange.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// AT870用ハンディクラス
    /// </summary>
    public class AT870Handy : HandyClass
    {
        /// <summary>
        /// Serial port in use. It is null between the moment liveCheck discards it and the next
        /// pass that rebuilds it.
        /// </summary>
        private SerialPort _com;
        /// <summary>
        /// COM port number recorded by Start. liveCheck builds the port name as "COM" followed by
        /// this value.
        /// </summary>
        private int _port;


        /// <summary>
        /// Background thread running liveCheck. It is null until Start and again after Stop.
        /// </summary>
        private Thread _liveCheckThread;
        /// <summary>
        /// Stop sets this to end the liveCheck loop. It is volatile so the thread sees the change
        /// without taking the lock.
        /// </summary>
        private volatile bool _liveThreadStop;
        /// <summary>
        /// True while liveCheck owns the port for a DD exchange. _com_DataReceived then returns
        /// without reading, so it does not consume the OK/NG reply that liveCheck is waiting for.
        /// </summary>
        private volatile bool _ddActive;

        /// <summary>
        /// Serialises _com access, every Write and every ReadLine across caller threads, the
        /// liveCheck thread and the DataReceived handler.
        /// </summary>
        private object _lock = new object();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public AT870Handy(string deviceName)
        {
            DeviceName = deviceName;
        }

        /// <summary>
        /// On Wi-Fi this only sets IsStart. Otherwise it records the port and evaluates
        /// isZennolioAP before starting the thread, because liveCheck reads both. A repeat call
        /// while the thread exists starts no second thread, but _port and isZennolioAP are still
        /// overwritten.
        /// </summary>
        public override void Start(int port)
        {
            if (IsWifi)
            {
                IsStart = true;
                return;
            }

            _port = port;

            isZennolioAP = IsZennolioAP(port);

            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(this.liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Sends "&gt;ST", the decimal index and CRLF; for example, index 7 gives "&gt;ST7\r\n". On
        /// serial nothing is written when the port is null or closed, or when CD is down on a link
        /// other than isZennolioAP, and no error is reported.
        /// </summary>
        public override void SendIndex(int index)
        {
            lock (_lock)
            {
                byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(">ST" + index.ToString() +"\r\n");
                if (IsWifi)
                {
                    wifiWrite(sendBytes);
                    return;
                }

                if (_com != null && _com.IsOpen)
                {
                    // On the isZennolioAP link CD is not required; other links need it.
                    if (isZennolioAP || _com.CDHolding)
                        _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// Writes data plus CRLF as code page 932 bytes, with the same Wi-Fi branch and port/CD
        /// gating as SendIndex.
        /// </summary>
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

                if (_com != null && _com.IsOpen)
                {
                    if (isZennolioAP || _com.CDHolding)
                        _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }
        /// <summary>
        /// Builds "tagid,Base64(data1),Base64(data2)". Each data field is encoded in code page 932
        /// before Base64, so commas or non-ASCII text inside a field cannot break the comma
        /// separation. Example: tagid "A1", data1 "x", data2 "" yields "A1,eA==," followed by CRLF.
        /// </summary>
        public void SendDataEx(string tagid,string data1,string data2)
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

                if (_com != null && _com.IsOpen)
                {
                    if (isZennolioAP || _com.CDHolding)
                        _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// Encodes "DD:" together with data in Base64, so the wire line is Base64 text plus CRLF
        /// with no visible prefix and no CRC. The queued path in liveCheck differs: it sends "DD:"
        /// in clear, then the Base64 text and an eight-digit hex CRC. Example: data "A" sends
        /// "REQ6QQ==\r\n".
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


                if (_com != null && _com.IsOpen)
                {
                    if (isZennolioAP || _com.CDHolding)
                        _com.Write(sendBytes, 0, sendBytes.Length);
                }
            }
        }

        /// <summary>
        /// On Wi-Fi it clears IsStart and calls wifiDisconnect. Otherwise it signals the thread and
        /// waits at most 5 s for it, then closes and disposes the port. It raises OnDisconnected
        /// whether or not a connection had been reported.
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

            if (_com != null && _com.IsOpen)
                _com.Close();
            if (_com != null)
                _com.Dispose();
            _com = null;
            OnDisconnected();
        }


        /// <summary>
        /// Each pass runs under _lock and does four things in order. It creates and configures the
        /// port if null, opens it if closed (pausing 200 ms after Open), and reports OnConnected
        /// when CD is up. It then discards the port if it is closed or, on links other than
        /// isZennolioAP, CD is down, so the next pass rebuilds it from scratch. After the locked
        /// section, isZennolioAP links service _queue and other links sleep 3 s.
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
                        if (isZennolioAP)
                            _com.BaudRate = 115200;
                        else
                            _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.NewLine = "\n";
                        // The 25 s ReadLine timeout bounds how long the DD exchange waits for each
                        // reply line before the exception path requeues the item.
                        _com.ReadTimeout = 25000;
                        _com.WriteTimeout = 500;
                        // Handlers are attached to each new SerialPort instance, so every rebuild
                        // after a discard re-attaches them.
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    if (_com != null && _com.IsOpen == false)
                    {
                        try
                        {
                            // Any Open failure is swallowed. The discard step below then drops the
                            // closed port, and the next pass tries again.
                            _com.Open();
                            Thread.Sleep(200);
                        }
                        catch { }

                        if (_com != null && _com.IsOpen && _com.CDHolding)
                            OnConnected();
                    }

                    if (_com != null)
                    {
                        // With isZennolioAP, an open port is kept even with CD down. Other links
                        // are dropped and rebuilt on the next pass.
                        if (_com.IsOpen == false || (!isZennolioAP && !_com.CDHolding))
                        {
                            _com.Close();
                            _com.Dispose();
                            _com = null;
                        }
                    }
                }

                if (isZennolioAP)
                {
                    string val = "";
                    // When an item is taken from _queue, it is sent as one framed line and the
                    // loop waits for the device's verdict.
                    if (_queue.TryTake(out val, 3000))
                    {
                        byte[] sendBytesRaw = System.Text.Encoding.GetEncoding(932).GetBytes("DD:" + val);
                        string btext = Convert.ToBase64String(sendBytesRaw);
                        byte[] sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes(btext);
                        // calcrc runs over the Base64 ASCII bytes only, not over the "DD:" prefix
                        // added next. Example: item "A" gives Base64 "REQ6QQ==", and the frame is
                        // "DD:REQ6QQ==" followed by the CRC as eight uppercase hex digits and
                        // CRLF.
                        int icrc = calcrc(sendBytes, sendBytes.Length);
                        // Each outgoing frame is appended to a local log file. Any file error is
                        // ignored, so logging cannot end the exchange.
                        try { System.IO.File.AppendAllText(@"c:\temp\dd.log", "DD:" + btext + icrc.ToString("X08") + "\r\n"); } catch { }
                        sendBytes = System.Text.Encoding.GetEncoding(932).GetBytes("DD:" + btext + icrc.ToString("X08") + "\r\n");
                        string indata = "";
                        // Set before the first write so the DataReceived handler leaves the reply
                        // for this thread's ReadLine. The finally block clears it on both success
                        // and failure.
                        _ddActive = true;
                        // An exception, such as a 25 s read timeout or a port that is not open,
                        // ends the exchange. The item goes back into the queue and is sent again
                        // after the 3 s pause the other path takes.
                        try
                        {
                            // NG causes the same frame to be written again, and only OK ends the
                            // loop. Lines that are neither are read and logged but otherwise
                            // skipped.
                            while (indata != "OK")
                            {
                                lock (_lock)
                                {
                                    _com.Write(sendBytes, 0, sendBytes.Length);
                                }
                                do
                                {
                                    lock (_lock)
                                    {
                                        indata = _com.ReadLine();
                                        try { System.IO.File.AppendAllText(@"c:\temp\dd.log", indata + "\r\n"); } catch { }
                                    }
                                } while (indata != "OK" && indata != "NG");
                            }
                        }
                        catch (Exception)
                        {
                            _queue.Add(val);
                            if (!_liveThreadStop)
                                Thread.Sleep(3000);
                        }
                        finally { _ddActive = false; }
                    }
                }
                else
                {
                    // Links other than isZennolioAP have no queue work, so the pass just waits 3
                    // s. The wait is skipped once Stop has been requested.
                    if (!_liveThreadStop)
                        Thread.Sleep(3000);
                }
            }
        }

        /// <summary>
        /// Maps CD transitions to OnConnected/OnDisconnected and ignores other pin events. It reads
        /// _com without taking _lock.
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
        /// Reads lines while bytes are pending. "&gt;CONNECTED" and "&gt;DISCONNECTED" change
        /// connection state only when they differ from IsConnected, and are then blanked. While not
        /// connected, lines not starting with "&gt;" are dropped; any line still left forces
        /// OnConnected and then goes to OnFindTag. Example: when disconnected, "&gt;T123" raises
        /// OnConnected and then OnFindTag("&gt;T123"), while "abc" is ignored.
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
                            // Returning, rather than reading, leaves pending bytes for the DD
                            // exchange in liveCheck.
                            if (_ddActive)
                                return;
                            // A ReadLine timeout or other error on one line is swallowed by the
                            // inner catch, and the loop checks BytesToRead again.
                            indata = _com.ReadLine();
                        }
                        if (indata.Equals(">CONNECTED") || indata.Equals(">DISCONNECTED"))
                        {
                            if (indata.Equals(">CONNECTED") != IsConnected)
                            {
                                if (IsConnected)
                                    OnDisconnected();
                                else
                                    OnConnected();
                            }
                            indata = "";
                        }
                        if (!IsConnected)
                        {
                            if (indata.Length > 0)
                            {
                                if (!indata.StartsWith(">"))
                                    indata = "";
                            }
                        }

                        if (indata.Length > 0)
                        {
                            if (!IsConnected)
                                OnConnected();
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
