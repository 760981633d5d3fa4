/*
 * Drives a tag reader through a text protocol at 115200 baud, with commands and replies ending in
 * a carriage return. Every 3000 ms the thread makes sure a port exists. When it opens one, it
 * first waits a random 0–990 ms, then sends "ID" if CTS is held, and it discards the port whenever
 * it is closed or CTS is low. The receive handler reads whole lines and chains the setup steps:
 * the ID reply sends the mode command, its reply sends the power setting from _pow, that reply
 * sends RFURF, and in trigger mode the last reply starts polling. Lines starting RFUGI carry a tag
 * code that is reported once and forgotten after 3000 ms unseen.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.IO.Ports;

namespace SynoLin
{
    /// <summary>
    /// テープリーダ
    /// CRemocon + ASIC UR30
    /// </summary>
    public class UR30 : HandyClass
    {
        //! 通信用インスタンス
        private SerialPort _com;

        //! COMポート監視スレッド
        private Thread _liveCheckThread;

        //! COMポート監視スレッド停止フラグ
        private volatile bool _liveThreadStop;

        //! 排他用オブジェクト
        private object _lock = new object();
        
        //! COM番号
        private int _port;

        //! 送信出力
        private int _pow;

        //! トリガーモードフラグ
        private bool _trigger;

        //! 読み取りしたコード一覧
        private Hashtable _tagList = new Hashtable();

        public UR30()
        {
        }

        /// <summary>
        /// This overload does nothing; the reader starts only through the overload that also takes
        /// power and trigger mode.
        /// </summary>
        public override void Start(int port)
        {
        }

        public void Start(int port, int pow, bool trigger)
        {
            // COM番号
            _port = port;
            // 送信出力
            _pow = (24 - pow) * 10;
            if (_pow > 240)
            {
                _pow = 240;
            }
            if (_pow < 100)
            {
                _pow = 100;
            }
            // トリガーモードフラグ
            _trigger = trigger;
            // スレッドを起動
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

        public void SendDataEx(string data)
        {
        }

        /// <summary>
        /// Does nothing if not started. Otherwise it stops the thread, sends the stop-polling
        /// command while the port is still open, releases the port and raises OnDisconnected.
        /// </summary>
        public override void Stop()
        {
            if (_liveCheckThread == null)
            {
                return;
            }
            // COMポート監視スレッドを終了
            _liveThreadStop = true;
            // スレッドの終了待ち
            _liveCheckThread.Join(5000);
            // 終了
            _liveCheckThread = null;
            // 受信終了
            if (_com != null && _com.IsOpen)
            {
                StopPolling();
                _com.Close();
            }
            // 開放
            if (_com != null)
            {
                _com.Dispose();
            }
            _com = null;
            OnDisconnected();
        }

        /// <summary>
        /// ポーリング
        /// </summary>
        public void StartPolling()
        {
            if (_com != null && _com.IsOpen)
            {
                // Writes the command without waiting for a reply; nothing is sent when no port is
                // open.
                _com.Write("RFUI\r");
            }
        }

        public void StopPolling()
        {
            if (_com != null && _com.IsOpen)
            {
                _com.Write("RFUS\r");
            }
        }

        /// <summary>
        /// COMポート監視
        /// </summary>
        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    // 接続されていないときオープン
                    if (_com == null)
                    {
                        _com = new SerialPort("COM" + _port);
                        // ReadLine splits replies on a carriage return, matching the "\r" that
                        // ends every command written here.
                        _com.NewLine = "\r";
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    // COMポートのオープン
                    if (_com != null && !_com.IsOpen)
                    {
                        try
                        {
                            // Waits a random 0–990 ms in 10 ms steps, seeded from TickCount,
                            // before opening. The lock is held during this wait, so the receive
                            // handler's reads wait too.
                            Thread.Sleep(new Random(Environment.TickCount).Next(100) * 10);
                            _com.Open();
                            // Pauses 200 ms after opening before checking CTS.
                            System.Threading.Thread.Sleep(200);
                        }
                        catch
                        {
                        }
                        // 折り返しを受信したら開始
                        if (_com != null && _com.IsOpen && _com.CtsHolding)
                        {
                            // "ID" is sent only on the pass that opens the port, so if its reply
                            // is lost the setup continues only after the port is closed and
                            // reopened.
                            _com.Write("ID\r");
                        }
                    }

                    // クローズ
                    if (_com != null)
                    {
                        // A port without CTS is closed and disposed, and the next pass, about 3000
                        // ms later, builds and opens a new one.
                        if (!_com.IsOpen || !_com.CtsHolding)
                        {
                            _com.Close();
                            _com.Dispose();
                            _com = null;
                        }
                    }

                    // 読み取り済みコードの状態を更新
                    if (_tagList.Count > 0)
                    {
                        List<string> del = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            if (Environment.TickCount - (int)_tagList[key] > 3000)
                            {
                                del.Add(key);
                            }
                        }
                        foreach (string key in del)
                        {
                            _tagList.Remove(key);
                        }
                    }
                }

                if (!_liveThreadStop)
                {
                    System.Threading.Thread.Sleep(3000);
                }
            }
        }

        /// <summary>
        /// PinChanged
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
            {
                return;
            }
            // Only a CTS drop is reported here; the connection itself is reported when the ID
            // reply arrives.
            if (e.EventType == SerialPinChange.CtsChanged)
            {
                if (!_com.CtsHolding)
                {
                    OnDisconnected();
                }
            }
        }

        /// <summary>
        /// Reports whether the current port is open and has unread bytes.
        /// </summary>
        private bool hasData()
        {
            try
            {
                // Reads _com once into a local so both checks use the same instance even if the
                // thread replaces the field in between; any exception reads as no data.
                SerialPort com = _com;
                return com != null && com.IsOpen && com.BytesToRead > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// データ受信
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            if (_com == null || !_com.IsOpen)
            {
                return;
            }

            while (hasData())
            {
                try
                {
                    string readData;
                    lock (_lock)
                    {
                        // Held under _lock so the read cannot overlap with the thread closing or
                        // replacing the port. A line not finished within 500 ms throws, and the
                        // catch below skips it.
                        readData = _com.ReadLine();
                    }
                    // Each setup reply returns after sending its command, so any lines still
                    // waiting are read in the next DataReceived event.
                    if (readData.StartsWith("ID."))
                    {
                        OnConnected();
                        if (_trigger)
                        {
                            _com.Write("RFUU2\r");
                        }
                        else
                        {
                            _com.Write("RFUU4\r");
                        }
                        return;
                    }
                    else if (readData.StartsWith("RFUU"))
                    {
                        // The power value is sent as two uppercase hex digits; 140 gives
                        // "RFUPS,01#008C,23#00".
                        _com.Write("RFUPS,01#00" + _pow.ToString("X02") + ",23#00\r");
                        return;
                    }
                    else if (readData.StartsWith("RFUPS,"))
                    {
                        _com.Write("RFURF,00,00\r");
                        return;
                    }
                    else if (readData.StartsWith("RFURF,"))
                    {
                        // Only trigger mode starts polling at the end of setup; in the other mode
                        // no command follows.
                        if (_trigger)
                        {
                            StartPolling();
                        }
                        return;
                    }
                    // 読み取りしたコード処理
                    string code = "";
                    if (readData.StartsWith("RFUGI"))
                    {
                        // The code is the second comma-separated field; a line with no comma
                        // throws, and the catch drops that line.
                        code = readData.Split(',')[1];
                    }

                    // コードが読み取れたとき
                    if (code.Length > 0)
                    {
                        // 読み取り済みコードの状態を更新
                        lock (_lock)
                        {
                            // A code already in the list only has its timestamp refreshed, and the
                            // empty string suppresses OnFindTag.
                            if (_tagList.ContainsKey(code))
                            {
                                _tagList[code] = Environment.TickCount;
                                code = "";
                            }
                            else
                            {
                                _tagList.Add(code, Environment.TickCount);
                            }
                        }

                        // 新規読み取りコードは上位レイヤー側に知らせる
                        if (code.Length > 0)
                        {
                            OnFindTag(code);
                        }
                    }
                }
                catch
                {
                }
            }
        }
    }
}
