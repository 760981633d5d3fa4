/*
 * Drives a serial handheld reader through a fixed setup command chain and suppresses repeated
 * reads of the same tag. Start(port,pow,buzzer) converts the power setting and starts liveCheck.
 * Every 3 s liveCheck creates or opens the port, sends "~rv" right after a successful open,
 * discards a closed port and prunes tags not seen for over 3 s. The reply handler answers each
 * setup reply with the next command (version, power, then key or buzzer, then "~af"). It reports
 * each tag once through OnFindTag until that tag expires from _tagList.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// Atid2用ハンディクラス
    /// </summary>
    public class Atid2 : HandyClass
    {
        private SerialPort _com;
        private int _port;
        /// <summary>
        /// Value sent with "~wp", derived in Start. Its range is 150–300 when a button is used and
        /// 20–180 otherwise.
        /// </summary>
        private int _pow;
        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;
        /// <summary>
        /// Set from the character at index 8 of the "~Rv0000" reply; it is true when that character
        /// is 'l'.
        /// </summary>
        private bool _blaster;
        /// <summary>
        /// Selects both the power formula in Start and whether "~wk1" or a buzzer command follows
        /// the power reply.
        /// </summary>
        private bool _useButton;
        private bool _buzzer;

        private object _lock = new object();
        /// <summary>
        /// Maps each tag string to the Environment.TickCount of its latest read. It is guarded by
        /// _lock and pruned by liveCheck.
        /// </summary>
        private System.Collections.Hashtable _tagList = new System.Collections.Hashtable();

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Atid2(bool useButton)
        {
            _useButton = useButton;
        }
        public override void Start(int port)
        {
        }
        /// <summary>
        /// 開始
        /// </summary>
        /// <param name="port">ポート番号</param>
        /// <param name="pow">出力</param>
        public void Start(int port,int pow)
        {
            Start(port, pow, false);
        }
        /// <summary>
        /// 開始
        /// </summary>
        /// <param name="port">ポート番号</param>
        /// <param name="pow">出力</param>
        /// <param name="buzzer">ブザー鳴動可</param>
        public void Start(int port, int pow, bool buzzer)
        {
            _port = port;
            _buzzer = buzzer;
            if (_useButton)
            {
                _pow = (30 - pow) * 10;
                if (_pow > 300)
                    _pow = 300;
                if (_pow < 150)
                    _pow = 150;
            }
            else
            {
                // 15mW以下の設定に対応
                _pow = (18 - pow) * 10;
                if (_pow > 180)
                    _pow = 180;
                if (_pow < 20)
                    _pow = 20;
            }

            // Port and power are stored before this check, so a repeat call updates them without
            // starting a second thread.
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
        }

        public override void SendData(string data)
        {
        }
        public void SendDataEx(string data)
        {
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

            // Reused each pass to collect expired keys. Removing entries from a Hashtable while
            // enumerating its Keys would throw, so removal happens in a second loop.
            List<string> removetag = new List<string>();
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        _com = new System.IO.Ports.SerialPort("COM" + _port.ToString());
                        _com.NewLine = "\r\n";
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    if (_com != null && _com.IsOpen == false)
                    {
                        try
                        {
                            // Random delay before each Open attempt: 0 to 990 ms in 10 ms steps.
                            System.Threading.Thread.Sleep(new Random(Environment.TickCount).Next(100) * 10);
                            _com.Open();
                            Thread.Sleep(200);
                        }
                        catch { }

                        if (_com != null && _com.IsOpen)
                        {
                            // This version request starts the setup chain that _com_DataReceived
                            // continues reply by reply.
                            _com.Write("~rv\r\n");
                        }
                    }

                    // Only a closed port is discarded here; pin state never drops it in this
                    // class.
                    if (_com != null && _com.IsOpen == false)
                    {
                        _com.Close();
                        _com.Dispose();
                        _com = null;
                        OnDisconnected();
                    }

                    if (_tagList.Count > 0)
                    {
                        removetag.Clear();
                        foreach (string key in _tagList.Keys)
                        {
                            // Entries older than 3000 ms expire, so a tag held in range keeps
                            // refreshing its time and is not reported again. A tag absent for
                            // longer is reported again; because pruning runs every 3 s, the gap
                            // can reach about 6 s.
                            if (Environment.TickCount - (int)_tagList[key] > 3000)
                            {
                                removetag.Add(key);
                            }
                        }
                        foreach (string key in removetag)
                        {
                            _tagList.Remove(key);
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

        /// <summary>
        /// データ受信
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Local copy used for the null and IsOpen checks, so the loop condition does not
            // dereference a field that Stop may set to null.
            SerialPort com = _com;
            if (com == null || !com.IsOpen)
                return;

            // Loops only while more than 3 bytes are waiting.
            while (com.IsOpen && com.BytesToRead > 3)
            {
                try
                {
                    string indata,foundtag;

                    lock (_lock)
                    {
                        indata = _com.ReadLine();
                    }
                    // Version reply: marks the link connected, records _blaster, then requests the
                    // power setting. Returning ends this handler call.
                    if (indata.StartsWith("~Rv0000"))
                    {
                        OnConnected();
                        _blaster = (indata[8] == 'l');
                        _com.Write("~wp" + _pow + "\r\n");
                        return;
                    }
                    // Power acknowledged. The next command is "~wk1" when a button is used;
                    // otherwise it is "~wb1" or "~wb0" depending on the buzzer flag.
                    if (indata.StartsWith("~Wp"))
                    {
                        if (_useButton)
                            _com.Write("~wk1\r\n");
                        else if(_buzzer)
                            _com.Write("~wb1\r\n");
                        else
                            _com.Write("~wb0\r\n");
                        return;
                    }
                    // Buzzer acknowledged; "~af" is the last command of the setup chain.
                    if (indata.StartsWith("~Wb"))
                    {
                        _com.Write("~af\r\n");
                        return;
                    }

                    foundtag = "";
                    // Tag text starts after a fixed prefix: 7 characters for "~eT", 5 for "~eC"
                    // and 6 for ">T". Each length check requires at least one character after the
                    // prefix. Example: ">T0001ABC" yields "ABC".
                    if (indata.StartsWith("~eT") && indata.Length > 7)
                    {
                        foundtag = indata.Substring(7);
                    }
                    if (indata.StartsWith("~eC") && indata.Length > 5)
                    {
                        // 拡張コマンド
                        foundtag = indata.Substring(5);
                    }
                    if (indata.StartsWith(">T") && indata.Length > 6)
                    {
                        // 自動読み出し
                        foundtag = indata.Substring(6);
                    }
                    if (foundtag.Length > 0)
                    {
                        // 連続読み込みを検出する
                        lock (_lock)
                        {
                            if (_tagList.ContainsKey(foundtag))
                            {
                                // 既存のタグなので、タグを読み込んだ時刻を記録して処理は行わない
                                _tagList[foundtag] = Environment.TickCount;
                                foundtag = "";
                            }
                            else
                            {
                                _tagList.Add(foundtag, Environment.TickCount);
                            }
                        }
                        if (foundtag.Length > 0)
                        {
                            // OnFindTag runs outside _lock, so handlers do not hold up liveCheck
                            // or other readers.
                            OnFindTag(foundtag);
                        }
                    }
                }
                catch { }
            }
        }
    }
}
