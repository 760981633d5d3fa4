/*
 * Runs a serial tag reader at 38400 baud from a background thread that opens the port, drops and
 * recreates it whenever it fails to open or CTS is not held, and sends a framed connection request
 * on every pass until the reader answers. _com_DataReceived builds frames from the incoming bytes
 * and checks each reply. Replies set _readOK, and the thread answers each one with an
 * acknowledgement frame on its next pass. Data frames yield 8-byte tag IDs, and each ID goes to
 * OnFindTag only once while the tag keeps being read. The thread removes entries not refreshed for
 * more than 3000 ms, so that tag can be reported again. Each thread pass and each change to
 * _sendData or _tagList made during receive runs under _lock.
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
    /// 東京パーセプトロン リーダー
    /// </summary>
    public class ASI4300 : HandyClass
    {
        //! 送信データ
        private List<byte> _sendData = new List<byte>();

        /// <summary>
        /// Held per instance. It survives between DataReceived calls, so a frame
        /// split across events keeps assembling.
        /// </summary>
        private List<byte> _receiveData = new List<byte>();

        /// <summary>
        /// Start-of-frame marker. SendData puts it first in every outgoing frame, and the receiver
        /// skips incoming bytes until it sees one.
        /// </summary>
        private const byte STX = 0x02;
        /// <summary>
        /// End-of-data marker. It comes just before the checksum and the 0x0d terminator, so in a
        /// complete received frame it sits three bytes from the end.
        /// </summary>
        private const byte ETX = 0x03;

        //! 通信用インスタンス
        private SerialPort _com;

        /// <summary>
        /// COM number. The port name is rebuilt from it ("COM" + _port) each time the thread
        /// creates a new SerialPort.
        /// </summary>
        private int _port;

        /// <summary>
        /// Becomes true only when the reader answers the connection request. While it is false, the
        /// thread resends the request on every pass.
        /// </summary>
        private bool _connected;

        /// <summary>
        /// Set by the receive handler when a reply needs acknowledging. The thread sends the
        /// acknowledgement frame and then clears the flag.
        /// </summary>
        private bool _readOK;

        //! COMポート監視スレッド
        private Thread _liveCheckThread;

        //! COMポート監視スレッド停止フラグ
        private volatile bool _liveThreadStop;

        //! 排他用オブジェクト
        private object _lock = new object();
        
        //! 読み取りしたコード一覧
        private Hashtable _tagList = new Hashtable();

        public ASI4300()
        {
        }

        /// <summary>
        /// Only records the port number and starts the thread on the first call. A later call while
        /// running just changes _port, which takes effect the next time the port is recreated.
        /// </summary>
        public override void Start(int port)
        {
            // COM番号
            _port = port;
            // スレッドを起動
            if (_liveCheckThread == null)
            {
                // A background thread, so the process can exit even if Stop is never called.
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void SendIndex(int index)
        {
            // Takes _lock so this raw write cannot interleave with a frame written by the thread,
            // or run while the thread is replacing _com.
            lock (_lock)
            {
                // 折り返しを受信したときだけ送信
                if (_com != null && _com.IsOpen && _com.CDHolding)
                {
                    // Sends the number as unframed ASCII digits, for example index 12 is sent as
                    // the two characters "12".
                    _com.Write(index.ToString());
                }
            }
        }

        public override void SendData(string data)
        {
        }

        /// <summary>
        /// Does nothing if not started. Otherwise it signals the thread, waits up to 5 s for its
        /// current pass (including a sleep of at most 500 ms) to finish, then releases the port and
        /// raises OnDisconnected.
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
            // Clearing the reference means a later Start builds a fresh port and repeats the
            // connection handshake.
            _com = null;
            _connected = false;
            OnDisconnected();
        }
        
        /// <summary>
        /// COMポート監視
        /// </summary>
        private void liveCheck()
        {
            // One pass roughly every 500 ms, covering connect, acknowledge and tag expiry.
            while (!_liveThreadStop)
            {
                // The whole pass runs under _lock because it may replace _com and rewrite
                // _sendData.
                lock (_lock)
                {
                    // 接続されていないときオープン
                    if (_com == null)
                    {
                        // A new port always restarts the handshake, so stale flags from the
                        // previous connection are cleared.
                        _readOK = false;
                        _connected = false;
                        // For example, port 3 gives "COM3".
                        _com = new SerialPort("COM" + _port);
                        _com.BaudRate = 38400;
                        _com.RtsEnable = true;
                        _com.DtrEnable = true;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        // The handlers are attached to this SerialPort instance only, so they are
                        // attached again whenever the port is recreated.
                        _com.DataReceived +=new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged +=new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    // COMポートのオープン
                    if (!_com.IsOpen)
                    {
                        // An open failure is swallowed; the IsOpen check below then discards the
                        // instance in the same pass.
                        try
                        {
                            _com.Open();
                        }
                        catch
                        {
                        }
                    }

                    // クローズ
                    if (!_com.IsOpen || !_com.CtsHolding)
                    {
                        // A port that is closed or has no CTS is disposed and set to null, so the
                        // next pass, about 500 ms later, tries again with a fresh instance.
                        _com.Close();
                        _com.Dispose();
                        _com = null;
                        _connected = false;
                    }
                    else
                    {
                        // The connection request is repeated on every pass while no connection
                        // reply has arrived.
                        if (!_connected)
                        {
                            _sendData.Clear();
                            _sendData.Add(0x4E);	// N
                            _sendData.Add(0x07);
                            _sendData.Add(0x00);
                            _sendData.Add(0x00);
                            _sendData.Add(0x00);
                            _sendData.Add(0x80);	// OpenMSB
                            _sendData.Add(0x00);	// OpenLSB
                            _sendData.Add(0x00);
                            _sendData.Add(0x00);
                            // SendData wraps this payload with STX, control byte, ETX, checksum
                            // and CR.
                            SendData();
                        }
                    }

                    // The acknowledgement goes out from the thread rather than from the receive
                    // handler, so it can lag the reply by up to one 500 ms pass.
                    if (_readOK)
                    {
                        // ACK
                        _sendData.Clear();
                        _sendData.Add(0x78);	// x
                        _sendData.Add(0x01);
                        _sendData.Add(0xF0);
                        SendData();
                        _readOK = false;
                    }

                    // 読み取り済みコードの状態を更新
                    if (_tagList.Count > 0)
                    {
                        // Expired keys are collected first, because removing from a Hashtable
                        // while enumerating its Keys throws.
                        List<string> del = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            // An entry is expired once it has gone unseen for more than 3000 ms;
                            // for example, one stamped at 10000 is removed when TickCount reaches
                            // 13001 or more.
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

                // Skips the sleep once Stop has been requested, so Join returns sooner.
                if (!_liveThreadStop)
                {
                    System.Threading.Thread.Sleep(500);
                }
            }
        }

        /// <summary>
        /// PinChanged
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            // Carrier-detect changes are reported directly as connect or disconnect events,
            // separately from the frame handshake.
            if (e.EventType == SerialPinChange.CDChanged)
            {
                if (_com.CDHolding)
                {
                    OnConnected();
                }
                else
                {
                    OnDisconnected();
                }
            }

        }

        /// <summary>
        /// データ受信
        /// </summary>
        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Reads one byte at a time until a read fails. With a 500 ms ReadTimeout, the handler
            // therefore keeps running until no byte has arrived for about half a second.
            byte[] buffer = new byte[1];
            int readCount = 0;

            // 受信
            while (true)
            {
                try
                {
                    readCount = _com.Read(buffer, 0, 1);
                }
                catch
                {
                    readCount = 0;
                }
                if (readCount != 1)
                {
                    break;
                }
                // Bytes before a start marker are discarded, which resynchronises after noise or a
                // partial frame.
                if (_receiveData.Count == 0)
                {
                    if (buffer[0] != STX)
                    {
                        continue;
                    }
                }
                _receiveData.Add(buffer[0]);
                // A 0x0d can also occur inside data, so it only ends a frame when ETX sits three
                // positions from the end; otherwise bytes keep accumulating.
                if (buffer[0] == 0x0d)
                {
                    // Requiring more than four bytes keeps the indexes 2, 3 and Count - 3 within
                    // the list.
                    if (_receiveData.Count > 4)
                    {
                        if (_receiveData[_receiveData.Count - 3] == ETX)
                        {
                            // A 7-byte frame laid out as STX, control, 0x30, 0x00, ETX, sum, CR is
                            // the connection reply. It ends the handshake and also schedules an
                            // acknowledgement.
                            if (_receiveData[2] == 0x30 && _receiveData[3] == 0x00 && _receiveData.Count == 7)
                            {
                                _readOK = true;
                                // 接続中
                                _connected = true;
                                OnConnected();
                            }
                            // Byte 2 equal to 0x31 is handled as an acknowledgement and is
                            // answered on the next thread pass.
                            if (_receiveData[2] == 0x31)
                            {// ACK
                                _readOK = true;
                            }
                            // A 9-byte 0x30 0x02 0xF0 frame carries a status byte at index 5: zero
                            // schedules the normal acknowledgement, and any other value is echoed
                            // back in an "O" frame.
                            if (_receiveData[2] == 0x30 && _receiveData[3] == 0x02 && _receiveData[4] == 0xf0 && _receiveData.Count == 9)
                            {
                                if (_receiveData[5] == 0)
                                {
                                    _readOK = true;
                                }
                                else
                                {// NAK
                                    // Taken because _sendData is shared with the thread, which may
                                    // be building a frame at the same moment.
                                    lock (_lock)
                                    {
                                        _sendData.Clear();
                                        _sendData.Add(0x4F);                    // O
                                        _sendData.Add(0x03);
                                        _sendData.Add(0x54);	                // T
                                        _sendData.Add(0x00);
                                        _sendData.Add(_receiveData[5]);
                                        SendData();
                                    }
                                }
                            }
                            // Tag data frames are longer than 15 bytes and hold (Count - 8) / 8
                            // IDs. A 16-byte frame holds one ID in bytes 5 to 12, and a 24-byte
                            // frame holds a second ID in bytes 13 to 20.
                            if (_receiveData[2] == 0x30 && _receiveData.Count > 15)
                            {
                                byte[] id = new byte[8];
                                for (int i = 0; i < (_receiveData.Count - 8) / 8; i++)
                                {
                                    for (int j = 0; j < 8; j++)
                                    {
                                        // Copies each 8-byte ID in reverse, so id[0] is byte 12
                                        // for the first tag and byte 20 for the second.
                                        id[j] = _receiveData[12 + i * 8 - j];
                                    }
                                    // Produces 16 uppercase hex characters with no separators, for
                                    // example bytes 01 AB ... become "01AB...".
                                    string code = System.BitConverter.ToString(id).ToUpper().Replace("-", "");

                                    lock (_lock)
                                    {
                                        // A tag already in the list only has its timestamp
                                        // refreshed, and continue skips the event, so a tag that
                                        // stays in view is reported once.
                                        if (_tagList.ContainsKey(code))
                                        {
                                            _tagList[code] = Environment.TickCount;
                                            code = "";
                                            continue;
                                        }                                    
                                        _tagList.Add(code, Environment.TickCount);
                                    }

                                    // New codes are reported outside _lock, so a slow OnFindTag
                                    // handler does not block the thread.
                                    if (code.Length > 0)
                                    {
                                        OnFindTag(code);
                                    }
                                }
                                _readOK = true;
                            }
                            // The buffer is cleared only after a frame whose ETX position checked
                            // out, whatever its type.
                            _receiveData.Clear();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Frames the payload as STX, 0x00 control byte, payload, ETX, checksum, 0x0d. For example,
        /// the acknowledgement 78 01 F0 goes out as 02 00 78 01 F0 03 6E 0D. Write errors are
        /// swallowed, so a failed send only shows up as a missing reply.
        /// </summary>
        private void SendData()
        {
            _sendData.Insert(0, 0x00);    // コントロールバイト
            _sendData.Insert(0, STX);
            _sendData.Add(ETX);
            // The checksum is computed after ETX has been appended, so it covers every byte from
            // STX to ETX.
            MakeSum();
            _sendData.Add(0x0d);

            byte[] sendBuf = _sendData.ToArray();
            try
            {
                _com.Write(sendBuf, 0, sendBuf.Length);
            }
            catch
            {
            }
        }

        /// <summary>
        /// チェックサムを追加
        /// </summary>
        private void MakeSum()
        {
            // Byte addition wraps modulo 256; in the acknowledgement example the total 0x16E is
            // stored as 0x6E.
            byte sum = 0;
            foreach (byte b in _sendData)
            {
                sum += b;
            }
            _sendData.Add(sum);
        }
    }
}
