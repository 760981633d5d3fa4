/*
 * Drives a serial tag reader at 115200 baud through a sequence numbered by _status. A fixed
 * startup exchange opens the connection, and after it a poll request and an ID fetch repeat for as
 * long as the port stays open. The background thread owns the port's lifetime and resends requests
 * when replies stop arriving. The receive handler reads whatever bytes arrived in one event,
 * treats them as one reply and decides the next step from the current _status, checking only a few
 * bytes of the reply. Tag IDs from fetch replies are reported once through OnFindTag and forgotten
 * after 3000 ms without a read.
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
    /// Balteck
    /// </summary>
    public class BALTECH : HandyClass
    {
        //! 送信データ
        private List<byte> _sendData = new List<byte>();

        //! 受信データ
        private static List<byte> _receiveData = new List<byte>();

        //! 通信用インスタンス
        private SerialPort _com;

        //! COMポート監視スレッド
        private Thread _liveCheckThread;

        //! COMポート監視スレッド停止フラグ
        private volatile bool _liveThreadStop;

        //! COM番号
        private int _port;

        //! 排他用オブジェクト
        private object _lock = new object();
        
        //! 送信OK
        private bool _sendOK;

        //! ステータス
        private int _status;

        //! 読み取りタイプ
        private byte _type;

        //! Passes since the last request or reply
        private int _check;

        //! 読み取りしたコード一覧
        private Hashtable _tagList = new Hashtable();

        public BALTECH()
        {
        }

        /// <summary>
        /// This overload does nothing; the reader starts only through the three-argument Start,
        /// which also sets the card types.
        /// </summary>
        public override void Start(int port)
        {
        }

        /// <summary>
        /// Builds the type byte sent in each poll request: base 0xF8, with 0x04 added for ISO15693
        /// and 0x01 for ISO14443. Both flags give 0xFD, only ISO14443 gives 0xF9, and neither gives
        /// 0xF8.
        /// </summary>
        public void Start(int port, bool ISO15693, bool ISO14443)
        {
            // COM番号
            _port = port;
            // 読み取りタイプ
            _type = 0xf8;
            if (ISO15693)
            {
                _type |= 0x4;
            }
            if (ISO14443)
            {
                _type |= 0x1;
            }
            // スレッドを起動
            if (_liveCheckThread == null)
            {
                // The monitoring thread is started only once; a second Start while running only
                // changes _port and _type.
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
        /// Does nothing if not started. Otherwise it stops the thread (waiting up to 5 s), releases
        /// the port and raises OnDisconnected, leaving _status to be reset when a new port is
        /// created.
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
                _com.Close();
            }
            // 開放
            if (_com != null)
            {
                _com.Dispose();
            }
            // With _com null, the next Start's first pass builds a new port and begins again at
            // status 0.
            _com = null;

            OnDisconnected();
        }
        
        /// <summary>
        /// COMポート監視
        /// </summary>
        void liveCheck()
        {
            // The reader is driven through _status 0..5. This thread sends the status 0 and 4
            // requests when _sendOK is set, and _com_DataReceived advances the state and sends the
            // others. Each pass runs under _lock, as does the reply handling.
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    // 接続されていないときオープン
                    if (_com == null)
                    {
                        // Every new port restarts the sequence at status 0, and _sendOK makes that
                        // pass send the first request.
                        _status = 0;
                        _sendOK = true;
                        _com = new SerialPort("COM" + _port);
                        _com.BaudRate = 115200;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    // COMポートのオープン
                    if (!_com.IsOpen)
                    {
                        try
                        {
                            _com.Open();
                        }
                        catch (Exception ex)
                        {
                            string s = ex.Message;
                        }
                    }

                    // When the port cannot be opened, the instance is discarded and OnDisconnected
                    // is raised. This repeats on every pass, about once a second, until the port
                    // opens.
                    if (!_com.IsOpen)
                    {
                        _com.Close();
                        _com.Dispose();
                        _com = null;
                        OnDisconnected();
                    }
                    else
                    {
                        // Sends only while _sendOK is set. Every place that sets it also leaves
                        // _status at 0 or 4, so these two cases cover every send made here.
                        if (_sendOK)
                        {
                            _sendData.Clear();
                            switch (_status)
                            {
                                // Status-0 request: any reply to it moves the sequence to status
                                // 1.
                                case 0:
                                    _sendData.Add(0x0c);
                                    _sendData.Add(0x00);
                                    _sendData.Add(0x00);			// LLH
                                    _sendData.Add(0x00);			// LLL
                                    _sendData.Add(0x00);			// CRC
                                    break;

                                // Poll request carrying the card-type byte built in Start; a reply
                                // of more than five bytes starting 0x0C moves to status 5.
                                case 4:
                                    _sendData.Add(0x0c);	
                                    _sendData.Add(0x01);
                                    _sendData.Add(0x00);			// 長さ
                                    _sendData.Add(0x04);
                                    _sendData.Add(0x00);			// モード
                                    _sendData.Add(0xFF);
                                    _sendData.Add(_type);			// タイプ
                                    _sendData.Add(0x01);
                                    _sendData.Add(0x00);			// チェック
                                    break;
                            }
                            // Resetting _check starts the timeout count from this send.
                            _check = 0;
                            _sendOK = false;
                            SendData();
                        }
                        else
                        {
                            // With no reply, a request is repeated once _check passes 3, i.e. on
                            // the fourth pass after the last request or reply. A lost handshake
                            // reply starts over at status 0, and a lost status-5 reply goes back to
                            // the status-4 request.
                            _check++;
                            if (_check > 3)
                            {
                                if (_status != 4)
                                {
                                    _status = _status == 5 ? 4 : 0;
                                }
                                _sendOK = true;
                            }
                        }
                    }

                    // 読み取り済みコードの状態を更新
                    lock (_lock)
                    {
                        // This lock is nested inside the pass's own lock on the same object, which
                        // is allowed because Monitor locks are re-entrant.
                        if (_tagList.Count > 0)
                        {
                            List<string> del = new List<string>();
                            foreach (string key in _tagList.Keys)
                            {
                                // An entry is expired once it has gone unseen for more than 3000
                                // ms; removal is deferred to the del list so the Keys enumeration
                                // is not modified.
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
                }

                if (!_liveThreadStop)
                {
                    // While polling at status 4 a pass takes about 250 ms, so an unanswered poll
                    // is resent after roughly 1 s. In the other states a pass takes about 1000 ms,
                    // so a lost reply costs roughly 4 s.
                    if (_status == 4)
                    {
                        System.Threading.Thread.Sleep(250);
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(1000);
                    }
                }
            }
        }

        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {

        }

        /// <summary>
        /// データ受信
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Ignores events from a port that has already been closed.
            if (_com == null || !_com.IsOpen)
            {
                return;
            }

            // Cleared at the start of every event, so each event's bytes are handled as one whole
            // reply; bytes arriving in a later event count as a separate reply.
            _receiveData.Clear();
            byte[] buffer = new byte[1];
            int readCount = 0;

            // 受信
            while (_com.BytesToRead > 0)
            {
                try
                {
                    readCount = _com.Read(buffer, 0, 1);
                }
                catch
                {
                    readCount = 0;
                }
                if (readCount == 1)
                {
                    _receiveData.Add(buffer[0]);
                }
                // Waits 100 ms when fewer than six bytes have arrived and none are pending. For
                // example, after 3 bytes it pauses once and keeps reading only if more bytes have
                // arrived by then; otherwise the loop ends.
                if (_receiveData.Count < 6 && _com.BytesToRead == 0)
                {
                    System.Threading.Thread.Sleep(100);
                }
            }

            // 処理
            lock (_lock)
            {
            // Any reply counts as activity, so the resend counter in liveCheck starts over.
            _check = 0;
            switch (_status)
            {
                // Any reply to the status-0 request is accepted. The handler moves to status 1 and
                // sends the next request from here, without waiting for the thread.
                case 0:
                    _status = 1;
                    _sendData.Clear();
                    _sendData.Add(0x0C);
                    _sendData.Add(0x00);
                    _sendData.Add(0x08);			// LLH
                    _sendData.Add(0x03);			// LLL
                    _sendData.Add(0x00);            // CRC
                    _sendData.Add(0x03);            // 3 バイトの情報を要求する
                    _sendData.Add(0xF0);            // Code
                    _sendData.Add(0x00);            // 予約
                    SendData();
                    break;
                
                case 1:
                    // The handshake continues only if byte 5 of the reply is 0x03. Otherwise the
                    // sequence falls back to status 0, and the thread resends the first request on
                    // its next pass.
                    if (_receiveData.Count > 5 && _receiveData[5] == 0x03)
                    {
                        _status = 2;
                        _sendData.Clear();
                        _sendData.Add(0x0C);
                        _sendData.Add(0x00);
                        _sendData.Add(0x04);            // LLH
                        _sendData.Add(0x00);            // LLL
                        _sendData.Add(0x00);            // CRC
                        SendData();
                    }
                    else
                    {
                        _status = 0;
                        _sendOK = true;
                    }
                    break;

                // Any reply in status 2 advances to status 3 and sends the next request.
                case 2:
                    _status = 3;
                    _sendData.Clear();
                    _sendData.Add(0x0C);
                    _sendData.Add(0x00);
                    _sendData.Add(0x05);            // LLH
                    _sendData.Add(0x00);            // LLL
                    _sendData.Add(0x00);            // CRC
                    SendData();
                    break;

                // The reply to the status-3 request completes the handshake: OnConnected is
                // raised, and the thread sends the first poll on its next pass.
                case 3:
                    OnConnected();
                    _status = 4;
                    _sendOK = true;
                    break;

                case 4:
                    // A reply of more than five bytes starting with 0x0C leads to an ID fetch. Any
                    // other reply leaves status 4 and lets the thread send the poll again.
                    if (_receiveData.Count > 5 && _receiveData[0] == 0x0C)
                    {
                        _status = 5;
                        _sendData.Clear();
                        _sendData.Add(0x0C);
                        _sendData.Add(0x01);
                        _sendData.Add(0x01);			// LLH
                        _sendData.Add(0x00);			// LLL
                        _sendData.Add(0x00);			// CRC
                        SendData();
                    }
                    else
                    {
                        _sendOK = true;
                    }
                    break;

                case 5:
                    // Byte 3 gives the ID length, which must be below 13 with all ID bytes present
                    // from index 5. The ID is read in reverse: for length 4 and 9 bytes received,
                    // id[0] is byte 8 and id[3] is byte 5.
                    if (_receiveData.Count > 8 && _receiveData[3] < 13 && _receiveData.Count >= 5 + _receiveData[3])
                    {
                        byte[] id = new byte[_receiveData[3]];
                        for (int i = 0; i < _receiveData[3]; i++)
                        {
                            id[i] = _receiveData[5 + _receiveData[3] - i - 1];
                        }
                        // Two uppercase hex characters per ID byte, with no separators.
                        string code = System.BitConverter.ToString(id).ToUpper().Replace("-","");

                        lock (_lock)
                        {
                            // A known code only has its timestamp refreshed, so OnFindTag fires
                            // once per tag until the entry expires.
                            if (_tagList.ContainsKey(code))
                            {
                                _tagList[code] = Environment.TickCount;
                            }
                            else
                            {
                                _tagList.Add(code, Environment.TickCount);
                                OnFindTag(code);
                            }
                        }
                    }
                    // Whether or not an ID was parsed, the handler returns to status 4 and sends
                    // the next poll itself, so polling runs at reply speed rather than at the
                    // thread's 250 ms pace.
                    _status = 4;
                    _sendData.Clear();
                    _sendData.Add(0x0C);
                    _sendData.Add(0x01);
                    _sendData.Add(0x00);			// LLH
                    _sendData.Add(0x04);			// LLL
                    _sendData.Add(0x00);			// CRC
                    _sendData.Add(0xFF);			// モード
                    _sendData.Add(_type);			// タイプ
                    _sendData.Add(0x01);
                    _sendData.Add(0x00);			// チェック
                    SendData();
                    break;
            }
            }
        }

        /// <summary>
        /// Writes _sendData unchanged, without adding any framing. If the write fails, the port is
        /// dropped and OnDisconnected is raised, so the thread's next pass builds a new port and
        /// restarts at status 0.
        /// </summary>
        private void SendData()
        {
            if (_com == null || !_com.IsOpen)
            {
                return;
            }
            
            byte[] sendBuf = _sendData.ToArray();
            try
            {
                _com.Write(sendBuf, 0, sendBuf.Length);
            }
            catch (Exception)
            {
                try
                {
                    _com.Close();
                    _com.Dispose();
                }
                catch 
                {
                }
                // Setting _com to null also makes later SendData calls return early until a new
                // port exists.
                _com = null;
                OnDisconnected();
            }
        }
    }
}
