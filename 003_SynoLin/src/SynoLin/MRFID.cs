/*
 * Talks to an RFID reader over 57600-baud serial in binary packets. Each packet has a 7F 80
 * header, two type bytes, a little-endian packet number and length, the body, and a 16-bit
 * one's-complement checksum. The thread opens or recreates the port and sends a system packet
 * right after each open. Once the reader's connection reply arrives, the thread polls with the
 * text command "RFI getid mode=S" and sends it again when no answer comes. The receive handler,
 * serialized by _receiveLock, assembles packets from the byte stream, acknowledges poll and
 * connection replies, and extracts tag codes from getid answers. Each tag is reported once through
 * OnFindTag until it has gone 3000 ms without being read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.IO.Ports;

namespace SynoLin
{
    /// <summary>
    /// 椿本RFIDリーダライタ
    /// </summary>
    public class MRFID : HandyClass
    {
        /// <summary>
        /// Every packet begins with STX1 then STX2, and the receiver discards bytes until it has
        /// seen this pair.
        /// </summary>
        private const byte STX1 = 0x7f;
        private const byte STX2 = 0x80;
        /// <summary>
        /// In each type pair, the byte ending in 1 goes first (index 2) and the byte ending in 2
        /// second (index 3); PMN marks a normal packet and SMN a system packet.
        /// </summary>
        private const byte TYP_PMN2 = 0x40;
        private const byte TYP_PMN1 = 0x00;
        private const byte TYP_SMN2 = 0x42;
        private const byte TYP_SMN1 = 0x00;
        /// <summary>
        /// Type pair used by SendACK for acknowledgement packets.
        /// </summary>
        private const byte TYP_ACK2 = 0x70;
        private const byte TYP_ACK1 = 0x00;

        //! 送信データ
        private static List<byte> _sendData = new List<byte>();

        //! 受信データ
        private static List<byte> _receiveData = new List<byte>();

        //! パケット番号
        private int _packetNo;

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

        //! 送受信処理実行時の排他用オブジェクト
        private object _receiveLock = new object();

        //! ポーリング応答フラグ
        private bool _pollingOK;

        //! Passes since the last getid request, or -1 before the connection reply
        private int _pollingWait = -1;

        //! 読み取りしたコード一覧
        private Hashtable _tagList = new Hashtable();

        public MRFID()
        {
        }

        public override void Start(int port)
        {
            // COM番号
            _port = port;
            // スレッドを起動
            if (_liveCheckThread == null)
            {
                // Background thread, so an un-stopped reader does not keep the process alive.
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void SendIndex(int index)
        {
            // Writes the number as plain ASCII digits outside any packet, and only while carrier
            // detect is held; for example 7 is sent as "7".
            lock (_lock)
            {
                // 折り返しを受信したときだけ送信
                if (_com != null && _com.IsOpen && _com.CDHolding)
                {
                    _com.Write(index.ToString());
                }
            }
        }

        public override void SendData(string data)
        {
            // Wraps the text as the body of a normal packet; characters outside ASCII become '?'
            // when encoded.
            lock (_lock)
            {
                _sendData.Clear();
                _sendData.AddRange(System.Text.Encoding.ASCII.GetBytes(data));
                SendData(false);
            }
        }

        public override void Stop()
        {
            // Does nothing if not started. Otherwise it waits up to 5 s for the thread, closes an
            // open port and raises OnDisconnected.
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
                _com.Dispose();
                _com = null;
            }
            OnDisconnected();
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
                        // A new port starts with no poll pending; polling begins only after the
                        // connection reply sets _pollingOK.
                        _pollingOK = false;
                        _pollingWait = -1;
                        // A fresh instance gets the handlers attached again; unlike the other
                        // settings here, RTS and DTR are left unset.
                        _com = new SerialPort("COM" + _port);
                        _com.BaudRate = 57600;
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;
                        _com.DataReceived +=new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged +=new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    // COMポートのオープン
                    if (!_com.IsOpen)
                    {
                        try
                        {
                            // Right after a successful open, a system packet with body 10 00 is
                            // sent. The receive handler treats a type 00 C2 reply whose body
                            // starts 10 00 01 01 as the connection reply.
                            _com.Open();
                            _sendData.Clear();
                            _sendData.Add(0x10);
                            _sendData.Add(0x00);
                            SendData(true);
                        }
                        catch
                        {
                        }
                    }

                    // If the open failed, the instance is dropped and the next pass, about 3000 ms
                    // later, builds a new one.
                    if (!_com.IsOpen)
                    {
                        _com.Dispose();
                        _com = null;
                    }

                    // プール処理
                    // A getid request left unanswered for four passes (lost, or its write failed)
                    // is sent again.
                    if (_pollingWait >= 0 && ++_pollingWait > 3)
                    {
                        _pollingOK = true;
                    }
                    // Set either by a reply or by the timeout above. Resetting _pollingWait to 0
                    // restarts the count, so at 800 ms per pass an unanswered poll is resent after
                    // about 3.2 s.
                    if (_pollingOK)
                    {
                        _pollingOK = false;
                        _pollingWait = 0;
                        _sendData.Clear();
                        // The poll is a text command carried in a normal packet and numbered from
                        // _packetNo.
                        _sendData.AddRange(System.Text.Encoding.ASCII.GetBytes("RFI getid mode=S"));
                        SendData(false);
                    }

                    // 読み取り済みコードの状態を更新
                    if (_tagList.Count > 0)
                    {
                        List<string> del = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            // An entry is expired once it has gone unseen for more than 3000 ms;
                            // keys go into del first because the Keys enumeration cannot be
                            // modified while it runs.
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
                    // Passes run every 800 ms while the port is open and every 3000 ms while
                    // trying to reopen it.
                    if (_com != null && _com.IsOpen)
                    {
                        System.Threading.Thread.Sleep(800);
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(3000);
                    }
                }
            }
        }

        /// <summary>
        /// PinChanged
        /// </summary>
        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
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
            // _receiveLock stops a second DataReceived event from reading the port while one is
            // still assembling a packet.
            lock (_receiveLock)
            {
                if (_com == null || !_com.IsOpen || _com.BytesToRead == 0)
                {
                    return;
                }

                byte[] buffer = new byte[1];
                // Large enough for the biggest accepted body (1026 bytes) plus its two checksum
                // bytes.
                byte[] moreBuffer = new byte[1024 + 4];
                int readCount = 0;

                // 受信
                while (true)
                {
                    readCount = 0;
                    try
                    {
                        // Checking BytesToRead first lets the loop end as soon as the buffer is
                        // empty, instead of waiting out the 500 ms read timeout.
                        if (_com.BytesToRead != 0)
                        {
                            readCount = _com.Read(buffer, 0, 1);
                        }
                    }
                    catch
                    {
                    }
                    if (readCount != 1)
                    {
                        break;
                    }
                    // Header sync: the first byte must be 7F, and a second byte other than 80
                    // throws away the partial header.
                    if (_receiveData.Count == 0)
                    {
                        if (buffer[0] != STX1)
                        {
                            continue;
                        }
                    }
                    if (_receiveData.Count == 1 && buffer[0] != STX2)
                    {
                        _receiveData.Clear();
                        continue;
                    }
                    _receiveData.Add(buffer[0]);
                    // More than seven bytes means the 8-byte header is complete, so the type and
                    // length can be read.
                    if (_receiveData.Count > 7)
                    {
                        // Type 00 F0 and 00 FF packets are dropped right after the header, without
                        // reading their bodies. Any body bytes are then scanned as ordinary input
                        // while looking for the next 7F 80.
                        if (_receiveData[2] == 0 && (_receiveData[3] == 0xf0 || _receiveData[3] == 0xff))
                        {
                            _receiveData.Clear();
                            continue;
                        }
                        // パケットサイズ
                        int size = _receiveData[6] + _receiveData[7] * 256;
                        // The length is little-endian, so bytes 6 = 0x10 and 7 = 0x00 give 16.
                        // Anything over 1026 is rejected because it would not fit moreBuffer.
                        if (size > 1024 + 2)
                        {
                            _receiveData.Clear();
                            continue;
                        }
                        // 残りのデータを受信
                        try
                        {
                            // Reads the body plus its two trailing bytes; a read timeout
                            // drops the whole frame.
                            readCount = 0;
                            while (readCount < size + 2)
                            {
                                // Read can return fewer bytes than asked for, so it is repeated
                                // until the body and checksum (size + 2 bytes) are in moreBuffer.
                                readCount += _com.Read(moreBuffer, readCount, size + 2 - readCount);
                            }
                        }
                        catch
                        {
                            _receiveData.Clear();
                            continue;
                        }
                        if (readCount != size + 2)
                        {
                            _receiveData.Clear();
                            continue;
                        }
                        // プール応答受信データ処理
                        if (_receiveData[2] == 0 && _receiveData[3] == 0xc0)
                        {
                            // 受信ACKを返す
                            SendACK();
                            // 受信文字列作成
                            string receive = System.Text.Encoding.ASCII.GetString(moreBuffer, 0, size);
                            // 読み取りしたコード処理
                            if (size > 22 && receive.IndexOf("getid") > 0)
                            {
                                // The code is the text after the last '=' in the body. For a
                                // tagid01= answer its first four characters are removed, so a last
                                // field "abcdefgh" gives "efgh". With no '=' at all, the whole
                                // body is used.
                                string[] subData = receive.Split('=');
                                if (receive.IndexOf("tagid01=") > 0)
                                {
                                    subData[subData.Length - 1] = subData[subData.Length - 1].Substring(4);
                                }
                                string code = subData[subData.Length - 1];

                                // 読み取り済みコードは状態を更新
                                lock (_lock)
                                {
                                    // A known code only has its timestamp refreshed, and the empty
                                    // string stops the event below.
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
                            _receiveData.Clear();
                            // Any 00 C0 reply, even one without a getid answer, allows the next
                            // pass to send a new poll.
                            _pollingOK = true;
                        }
                        else if (_receiveData[2] == 0)
                        {
                            // 接続確認応答
                            if (_receiveData[3] == 0xc2)
                            {
                                // Only a connection reply whose body starts 10 00 01 01 is
                                // acknowledged and begins polling; other 00 C2 bodies are ignored.
                                if (moreBuffer[0] == 0x10)
                                {
                                    if (moreBuffer[1] == 0x00)
                                    {
                                        if (moreBuffer[2] == 0x01)
                                        {
                                            if (moreBuffer[3] == 0x01)
                                            {
                                                // 受信ACKを返す
                                                SendACK();
                                                _pollingOK = true;
                                                OnConnected();

                                                _receiveData.Clear();
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        // Every completed packet is cleared here, and the loop goes on to any
                        // bytes still waiting in the port.
                        _receiveData.Clear();
                    }
                }
            }
        }


        /// <summary>
        /// ACKを送る
        /// </summary>
        private void SendACK()
        {
            // Runs before _receiveData is cleared, because the acknowledgement echoes bytes 4 and
            // 5 (the packet number) of the received packet. It is sent with zero length and no
            // checksum, and does not advance _packetNo.
            lock (_lock)
            {
                _sendData.Clear();
                _sendData.Add(STX1);    // ST1
                _sendData.Add(STX2);    // ST2
                _sendData.Add(TYP_ACK1);
                _sendData.Add(TYP_ACK2);    // ACKコマンド;
                _sendData.Add(_receiveData[4]);
                _sendData.Add(_receiveData[5]);
                _sendData.Add(0x00);    // パケットサイズ 
                _sendData.Add(0x00);
                byte[] sendBuf = _sendData.ToArray();
                try
                {
                    _com.Write(sendBuf, 0, sendBuf.Length);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// データ送信
        /// </summary>
        private void SendData(bool system)
        {
            // Adds the header fields in front of the body by inserting at index 0 in reverse
            // order. For example, body 10 00 as system packet 5 becomes 7F 80 00 42 05 00 02 00 10
            // 00, followed by the checksum.
            int size = _sendData.Count;
            _sendData.Insert(0, (byte)(size / 256));	    // パケットサイズ
            _sendData.Insert(0, (byte)(size % 256));	    // パケットサイズ
            _sendData.Insert(0, (byte)(_packetNo / 256));	// パケット番号
            _sendData.Insert(0, (byte)(_packetNo % 256));	// パケット番号
            if (system)
            {
                _sendData.Insert(0, TYP_SMN2);	                // システムシーケンス番号 
                _sendData.Insert(0, TYP_SMN1);	                // システムシーケンス番号 
            }
            else
            {
                _sendData.Insert(0, TYP_PMN2);	                // システムシーケンス番号 
                _sendData.Insert(0, TYP_PMN1);	                // システムシーケンス番号 
            }
            _sendData.Insert(0, STX2);	                    // ST2
            _sendData.Insert(0, STX1);	                    // ST1
            MakeSum();

            byte[] sendBuf = _sendData.ToArray();
            try
            {
                _com.Write(sendBuf, 0, sendBuf.Length);
            }
            catch
            {
            }
            // The packet number advances even when the write failed.
            _packetNo++;
        }

        /// <summary>
        /// チェックサム
        /// </summary>
        private void MakeSum()
        {
            int max = _sendData.Count;
            int i;
            UInt64 sum = 0;

            // Adds the bytes as little-endian 16-bit words, header included. With 10 bytes, i runs
            // 10, 8, 6, 4, 2 and pairs up indexes 0–1 through 8–9. With 9 bytes, i stops at 1 and
            // the last byte is added on its own below.
            for (i = max; i > 1; i -= 2)
            {
                sum += (UInt64)(_sendData[_sendData.Count - i] + _sendData[_sendData.Count - i + 1] * 256);
            }
            if (i > 0)
            {
                sum += _sendData[_sendData.Count - 1];
            }
            // Folds the carries back into 16 bits and complements the result. For example, 0x1234
            // + 0xFFFF = 0x11233 folds to 0x1234 and gives checksum 0xEDCB, appended low byte
            // first as CB ED.
            sum = (sum & 0xffff) + (sum >> 16);
            int sumData = ~(int)((sum >> 16) + (sum & 0xffff)) & 0xffff;
            _sendData.Add((byte)(sumData % 256));
            _sendData.Add((byte)(sumData / 256));
        }
    }
}
