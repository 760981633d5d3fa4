/*
 * Drives a reader device over a serial port through framed request/reply exchanges and turns its
 * tag inventory results into Connected, Disconnected, FindTag and LostTag events. MonitorStart
 * launches two background threads. The monitor thread reconnects when the port is closed, polls
 * for tags, stamps each tag ID with Environment.TickCount and ages out IDs not seen within
 * persistTime. The event thread drains a blocking queue and raises the matching static event. Each
 * command fills the shared _sendData buffer under _lock, SendData frames and writes it, and
 * ReceiveData reads the reply frame into the shared _receiveData buffer.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;
using System.Collections;
using System.Runtime.CompilerServices;


namespace FenbeLor
{
    public delegate void DorlatixHandyEventHandler(object sender, DorlatixHandyEventArgs e);

    public class DorlatixHandy
    {
        /// <summary>
        /// Producer/consumer queue between threads. The monitor thread, Connect, Disconnect,
        /// ClearEvent and MonitorStop put items; EventThread alone takes them. A null item only
        /// wakes the consumer and carries no event.
        /// </summary>
        private class ReceiveChannel
        {
            private readonly Queue requestQueue = new Queue();
            private readonly object lockObject = new object();
            /// <summary>
            /// Auto-reset: each Set releases one waiter, and a Set with nobody waiting stays
            /// signalled, so a put made before WaitOne is not lost.
            /// </summary>
            private AutoResetEvent autoEvent = new AutoResetEvent(false);

            public void putRequest(DorlatixHandyEventArgs request)
            {
                lock (lockObject)
                {
                    try{
                        requestQueue.Enqueue(request);
                    }catch{}
                }
                // Signalled after the lock is released, so the woken consumer can take the lock at
                // once.
                autoEvent.Set();
            }
            public DorlatixHandyEventArgs takeRequest()
            {
                // Waits only when the queue looks empty. If Dequeue still finds it empty, the
                // exception is swallowed and null is returned, which EventThread handles like a
                // wake-up.
                if (requestQueue.Count <= 0)
                {
                    autoEvent.WaitOne();
                }
                DorlatixHandyEventArgs eventArgs = null;
                lock (lockObject)
                {
                    try{
                        // The null wake-up items from ClearEvent and MonitorStop come out of the
                        // cast as null.
                        eventArgs = requestQueue.Dequeue() as DorlatixHandyEventArgs;
                    }catch{}
                }
                return eventArgs;
            }

            /// <summary>
            /// Only the event thread calls it, after ClearEvent has queued a null to
            /// wake it.
            /// </summary>
            public void clearRequest()
            {
                lock (lockObject)
                {
                    requestQueue.Clear();
                }
            }
        }

        public enum ACQUIREMODE
        {
            GLOBALSCROLL = 0,
            INVENTORY = 1
        }
        /// <summary>
        /// Read on every GetTaglist call, so a change takes effect on the next poll.
        /// </summary>
        public static ACQUIREMODE AcquireMode = ACQUIREMODE.GLOBALSCROLL;
        public static string ReaderVersion { get { return _readerVersion; } } 

        /// <summary>
        /// Built by Connect from reply bytes 8 to 10, e.g. 1, 2, 0 gives "1.2.0". Disconnect resets
        /// it to empty.
        /// </summary>
        static string _readerVersion = "";
        //常数
        const byte DLE = 0x10;
        const byte SOM = 0x01;
        const byte EOM = 0x02;
        /// <summary>
        /// GetTaglist returns this exact text when the port is closed or a reply is short or bad,
        /// so callers compare against it.
        /// </summary>
        const string BUSY = "Not Ready";

        const byte ReaderNumber=0x00;
        /// <summary>
        /// Register start value and polynomial for the CRC-16 computed in MakeCRC.
        /// </summary>
        const uint CRCPRELOAD = 0xffff;
        const uint CRCPOLY = 0x1021;

        /// <summary>
        /// Every exchange clears and refills these buffers, so they are used only while _lock is
        /// held. C# locks are reentrant, so helpers called inside a locked command can take _lock
        /// again.
        /// </summary>
        static List<byte> _sendData = new List<byte>();
        static List<byte> _receiveData = new List<byte>();

        /// <summary>
        /// Placed at body offset 0 of each request. ReceiveData keeps only replies whose byte 2
        /// equals it, which drops replies to earlier requests.
        /// </summary>
        static byte _sessionID = 0x13;
        static object _lock = new object();

        /// <summary>
        /// Counts consecutive ReceiveData timeouts. A third one calls Disconnect. Connect and each
        /// good frame reset it to zero.
        /// </summary>
        static int _lostCount = 0;

        static SerialPort _com = null;
        static int _comPort;
        static int _pollingTime;
        static int _persistTime;
        static int _rfPower;

        public static event EventHandler Connected;
        public static event EventHandler Disconnected;
        public static event DorlatixHandyEventHandler FindTag;
        public static event DorlatixHandyEventHandler LostTag;

        static bool _monitorThreadStop = false;
        static Thread _monitorThread = null;
        volatile static bool _clearTagList = false;
        /// <summary>
        /// Maps a tag ID string to the TickCount of its last sighting. It is created by
        /// MonitorStart and read and written only by the monitor thread.
        /// </summary>
        static Hashtable _tagList;

        static Boolean _eventThreadStop = false;
        static Thread _eventThread = null;
        volatile static Boolean _clearEvent = false;
        static ReceiveChannel _eventChannel = new ReceiveChannel();


        /// <summary>
        /// Events dequeued while a clear is pending are dropped. The queue is then emptied and the
        /// flag reset. The loop ends only when the stop flag is set and a put wakes the pending
        /// takeRequest.
        /// </summary>
        static void EventThread()
        {
            while (!_eventThreadStop)
            {
                DorlatixHandyEventArgs eventArgs = _eventChannel.takeRequest();
                if (eventArgs != null && !_clearEvent)
                {
                    switch (eventArgs.EventTypeValue)
                    {
                        case DorlatixHandyEventArgs.EventType.CONNECTED:
                            // A null argument makes RaiseEvent pass EventArgs.Empty.
                            if (Connected != null) { RaiseEvent(Connected, null); }
                            break;
                        case DorlatixHandyEventArgs.EventType.DISCONNECTED:
                            if (Disconnected != null) { RaiseEvent(Disconnected, null); }
                            break;
                        case DorlatixHandyEventArgs.EventType.FINDTAG:
                            if (FindTag != null) { RaiseEvent(FindTag, eventArgs); }
                            break;
                        case DorlatixHandyEventArgs.EventType.LOSTTAG:
                            if (LostTag != null) { RaiseEvent(LostTag, eventArgs); }
                            break;
                    }
                }
                if (_clearEvent)
                {
                    _eventChannel.clearRequest();
                    _clearEvent = false;
                } 
            }
        }


        /// <summary>
        /// Calls each subscriber separately with a new object as sender. A handler whose target
        /// derives from Form and needs marshalling runs through Form.Invoke, which blocks the event
        /// thread until the handler returns. Static handlers and any other targets run directly on
        /// the event thread.
        /// </summary>
        internal static void RaiseEvent(Delegate targetEvent, EventArgs eventArgs)
        {
            object[] param;
            if (eventArgs == null)
            {
                param = new object[] { new object(), EventArgs.Empty };
            }
            else
            {
                param = new object[] { new object(), eventArgs };
            }
            foreach (Delegate method in targetEvent.GetInvocationList())
            {
                if (method.Target != null && method.Target.GetType().IsSubclassOf(typeof(Form)))
                {
                    if (((Form)(method.Target)).InvokeRequired)
                    {
                        ((Form)(method.Target)).Invoke(method,param);
                    }
                    else
                    {
                        method.DynamicInvoke(param);
                    }
                }
                else
                {
                    method.DynamicInvoke(param);
                }

            }
        }

        /// <summary>
        /// TagListをクリアーし、次回のGetTagListでは現在存在しているTagIDをすべてリストア
        /// プする。TagLISTはポーリング時に更新される。Monitorがスタートしていないときは
        /// 何もしない。
        /// </summary>
        public static void ClearTagList()
        {
            // Before MonitorStart, _tagList may not exist yet.
            if (_monitorThread == null)
                return;
            // Acted on by the monitor thread at the end of its pass. Forgotten tags raise no
            // LOSTTAG, and any still present raise FINDTAG again on the next poll.
            _clearTagList = true;
        }

        /// <summary>
        /// イベントのクリアーを行う。既に発生したイベントは破棄される。
        /// Monitorがスタートしていないときは何もしない。
        /// </summary>
        public static void ClearEvent()
        {
            // The null put wakes EventThread even when the queue is empty, so it sees the flag
            // promptly.
            if ((_eventThread == null) || _eventThreadStop)
                return;
            _clearEvent = true;
            _eventChannel.putRequest(null);
        }

        /// <summary>
        /// ハンディーからのイベント監視をスタートさせます。
        /// </summary>
        /// <param name="portNum">使用するポート番号</param>
        /// <param name="rfPower">出力パワー</param>
        /// <param name="pollingTime">Inventoryリクエストの繰り返し間隔</param>
        /// <param name="persistTime">タグを失った時にイベントを発生させるまでの時間</param>
        public static void MonitorStart(int portNum, int rfPower, int pollingTime,int persistTime)
        {
            // A pollingTime of 0 means the monitor loop never sleeps between passes.
            if (_monitorThread != null)
            { throw new Exception("Monitor already started."); }
            if (rfPower < 0 || rfPower > 255)
            { throw new Exception("Invalid rfPower value."); }
            if (pollingTime < 0)
            { throw new Exception("Invalid polling value."); }

            _comPort = portNum;
            _rfPower = rfPower;
            _pollingTime = pollingTime;
            _persistTime = persistTime;
            _tagList = new Hashtable();

            // The event thread starts first, so the consumer is running before the monitor thread
            // can queue CONNECTED.
            _eventThread = new Thread(EventThread);
            _eventThread.IsBackground = true;
            _eventThreadStop = false;
            _eventThread.Start();

            _monitorThread = new Thread(MonitorThread);
            _monitorThread.IsBackground = true;
            _monitorThreadStop = false;
            _monitorThread.Start();
        }


        /// <summary>
        /// ハンディーイベント監視スレッドを停止させます。
        /// </summary>
        public static void MonitorStop()
        {
            if (_monitorThread == null) { return; }
            
            // Zeroing the interval makes any further Sleep in the monitor loop return at once.
            _monitorThreadStop = true;
            _pollingTime = 0;
            _eventThreadStop = true;
            // Wakes EventThread if it is blocked in takeRequest, so it can see the stop flag.
            _eventChannel.putRequest(null);

            // Each Join gives up after 5 s, so this can return while a thread still runs. The port
            // is not closed here; Disconnect does that. Nulling _monitorThread lets MonitorStart
            // be called again.
            _monitorThread.Join(5000);
            _eventThread.Join(5000);
            _monitorThread = null;
        }

        /// <summary>
        /// MonitorStartメソッドから呼ばれるスレッドです。ハンディーからのイベント
        /// を監視し、必要に応じてイベントを作成して各フォームのメインスレッドに送
        /// ります。
        /// </summary>
        private static void MonitorThread()
        {
            // Each pass: reconnect if needed, poll, sleep, expire old tags, then apply any
            // ClearTagList request.
            while (!_monitorThreadStop)
            {
                //切断
                if (_com == null || !_com.IsOpen)
                {
                    // portNum is first checked here, on the monitor thread; an out-of-range value
                    // fails this pass and is tried again on the next.
                    try
                    {
                        Connect(_comPort, _rfPower);
                    }
                    catch
                    {
                    }
                }

                //Inventory
                if (_com != null && _com.IsOpen)
                {
                    // With force false, GetTaglist returns "" unless the button is pressed, so
                    // tags are refreshed only while it is held. INVENTORY results end in a comma,
                    // hence the empty-ID check below.
                    string taglist = GetTaglist(false);
                    if (!taglist.Equals(BUSY) && taglist.Length > 0)
                    {
                        foreach (string tagid in taglist.Split(','))
                        {
                            if (tagid.Length > 0)
                            {
                                if (_tagList.Contains(tagid))
                                {
                                    // A known tag only gets a new timestamp. FINDTAG is raised
                                    // once, on first sighting.
                                    _tagList[tagid] = Environment.TickCount;
                                }
                                else
                                {
                                    _tagList.Add(tagid, Environment.TickCount);
                                    _eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.FINDTAG, tagid));
                                }
                            }
                        }

                    }
                }

                //指定時間待つ
                if (!_monitorThreadStop){ Thread.Sleep(_pollingTime); }

                //taglistの中身チェック
                if (_tagList.Count > 0)
                {
                    // Keys are collected first because removing from a Hashtable while enumerating
                    // its Keys throws.
                    List<string> removeList = new List<string>();
                    foreach (string tagid in _tagList.Keys)
                    {
                        // int subtraction wraps unchecked, so elapsed time stays right across a
                        // TickCount rollover. Example: stamp 1000, now 4500, persistTime 3000
                        // gives 3500 > 3000, so LOSTTAG is raised.
                        if (Environment.TickCount - (int)_tagList[tagid] > _persistTime)
                        {
                            _eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.LOSTTAG, tagid));
                            removeList.Add(tagid);
                        }
                    }
                    foreach (string tagid in removeList)
                    {
                        _tagList.Remove(tagid);
                    }
                }
                if (_clearTagList)
                {
                    _tagList.Clear();
                    _clearTagList = false;
                }
            }
        }

        /// <summary>
        /// 指定したパラメータを使ってハンディーとの通信を開始します。
        /// </summary>
        /// <param name="portNum">使用するポート番号</param>
        /// <param name="rfPower">出力パワー</param>
        /// <returns>成功したかどうか</returns>
        public static bool Connect(int portNum,int rfPower)
        {
            // Bad arguments and an already open port throw. Device failures return false.
            if (portNum < 1 || portNum > 16)
            { throw new Exception("Invalid portNum value.");  }
            if(rfPower<0 || rfPower>255)
            { throw new Exception("Invalid rfPower value.");  }
            if (_com != null && _com.IsOpen)
            { throw new Exception("COM port already open."); }

            // The lock is held for the whole handshake, so no other command can interleave its
            // frames.
            lock (_lock)
            {
                // 115200 baud, 8N1. The 500 ms read timeout makes each failed single-byte Read in
                // ReceiveData take about that long.
                _com = new SerialPort("COM" + portNum.ToString(), 115200, Parity.None, 8, StopBits.One);
                _com.ReadTimeout = 500;
                _com.WriteTimeout = 500;
                _lostCount = 0;
                try
                {
                    // If Open fails, IsOpen stays false and the method falls through to return
                    // false. The monitor loop then retries because the port is not open.
                    _com.Open();
                }
                catch (Exception)
                {
                    //例外は送出しない
                }

                //COM速度違いチェック
                if( _com.IsOpen && _com.CDHolding == false)
                {
                    _com.Close();
                    _com.Dispose();
                    _com = null;
                    return false;
                }

                if (_com.IsOpen)
                {
                    // The first exchange sends the one-byte payload 0x00. A device is accepted
                    // only if the reply has at least 11 bytes, because the version is read from
                    // bytes 8 to 10.
                    _sendData.Clear();
                    _sendData.Add( 0x00);
                    SendData();
                    ReceiveData();

                    //デバイスが接続されていない
                    if (_receiveData.Count < 11)
                    {
                        _com.Close();
                        _com = null;
                        return false;
                    }

                    _readerVersion = _receiveData[8].ToString("d") + "." + _receiveData[9].ToString("d") + "." + _receiveData[10].ToString("d");


                    // Two setup commands follow, the first carrying rfPower. Their replies are
                    // read only to keep the exchange in step, and are not checked.
                    _sendData.Clear();
                    _sendData.Add(0x09);
                    _sendData.Add((byte)rfPower);
                    SendData();
                    ReceiveData();

                    _sendData.Clear();
                    _sendData.Add(0x16);
                    _sendData.Add(0x01);
                    SendData();
                    ReceiveData();

                    // CONNECTED is queued only after the full handshake.
                    _eventChannel.putRequest( new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.CONNECTED, ""));

                }
                return _com.IsOpen;
            }
        }


        /// <summary>
        /// 現在Handyに接続されているかどうかを表します。電源を切ったりしても、接続して
        /// いるように見える場合があります。その場合はGetTagListを一定時間ないに呼び出
        /// して、文字列"Not Ready"が返ってこないかどうかを判断してください。
        /// </summary>
        public static bool IsConnect
        {
            get
            {
                return _com != null && _com.IsOpen;
            }
        }

        /// <summary>
        /// TagIDのリストを取得します。取得できない場合は"Not Ready"が返される
        /// ので、常に呼び出し側でチェックしてください。
        /// </summary>
        /// <param name="force">トリガー状態を無視するかどうか</param>
        /// <returns>strのフルテキストはカンマ区切り</returns>
        public static string GetTaglist(bool force)
        {
            if(_com==null || !_com.IsOpen)
            { return BUSY; }

            StringBuilder tagID;

            lock (_lock)
            {
                // IsButtonPushed runs its own exchange while this lock is held, which works
                // because locks are reentrant.
                if (!force && !IsButtonPushed)
                {
                    return "";
                }
                tagID = new StringBuilder("");

                // Reply status is at byte 6, data length at byte 8 and data from byte 9. Status 1
                // returns "", other nonzero values return BUSY. A nonzero first status sends the
                // request once more, and the second reply decides.
                if (AcquireMode == ACQUIREMODE.GLOBALSCROLL)
                {
                    _sendData.Clear();
                    _sendData.Add(0x3E);
                    SendData();
                    ReceiveData();

                    if (_receiveData.Count < 7)
                    { return BUSY; }
                    else if (_receiveData[6] != 0)
                    {
                        //GlobalScroll・・・Inventry中
                        _sendData.Clear();
                        _sendData.Add(0x3E);
                        SendData();
                        ReceiveData();
                        //Not ReadyのときrecevieされたBufferがNull
                        if (_receiveData.Count < 7)
                        { return BUSY; }
                    }
                    if (_receiveData[6] == 1)
                    { return ""; }
                    else if (_receiveData[6] != 0)
                    { return BUSY; }

                    int length = _receiveData[8];
                    if (_receiveData.Count < 9 + length)
                    {
                        if (tagID.Length > 0)
                        { return tagID.ToString(); }
                        else
                        { return BUSY; }
                    }

                    // Formats data bytes 2 to length-1 in hex, with a space after each odd index
                    // except the last. Example: length 6 uses bytes 11 to 14 and gives "AABB
                    // CCDD", one ID without a comma.
                    for (int i = 2; i < length; i++)
                    {
                        tagID.Append(_receiveData[9 + i].ToString("X2"));
                        if (i % 2 == 1 && i < length - 1)
                        {
                            tagID.Append(" ");
                        }
                    }
                }
                else
                {
                    // Sends one fixed request. Reply byte 5 must be 0x01. Further frames are then
                    // read without a new request: 0x02 frames carry a tag, and 0x03 ends the
                    // stream.
                    _sendData.Clear();
                    _sendData.Add(0x40);
                    _sendData.Add(0x00);
                    _sendData.Add(0x01);
                    _sendData.Add(0x05);
                    _sendData.Add(0x03);
                    _sendData.Add(0x03);
                    _sendData.Add(0x01);
                    _sendData.Add(0x03);

                    SendData();
                    ReceiveData();
                    if (_receiveData.Count < 6)
                    { return BUSY; }

                    if (_receiveData[5] == 0x01)
                    {
                        do
                        {
                            ReceiveData();
                            // A timeout mid-stream returns the tags gathered so far, or BUSY if
                            // there are none.
                            if (_receiveData.Count < 6)
                            {
                                if (tagID.Length > 0)
                                { return tagID.ToString(); }
                                else
                                { return BUSY; }
                            }

                            if (_receiveData[5] != 0x02 && _receiveData[5] != 0x03)
                            { return BUSY; }
                            if (_receiveData[5] == 0x02)
                            {
                                if (_receiveData.Count < 9)
                                { return BUSY; }
                                // Only frames whose byte 6 is 0 add an ID. Example: length 4 with
                                // data 01 02 03 04 adds "0102 0304,".
                                if (_receiveData[6] == 0x00)
                                {
                                    int length = _receiveData[8];
                                    if (_receiveData.Count < 9 + length)
                                    { return BUSY; }
                                    for (int i = 0; i < length; i++)
                                    {
                                        tagID.Append(_receiveData[9 + i].ToString("X2"));
                                        if (i % 2 == 1 && i < length - 1)
                                        {
                                            tagID.Append(" ");
                                        }
                                    }
                                    tagID.Append(",");
                                }
                            }
                        } while (_receiveData[5] != 0x03);
                    }
                    else
                    {
                        return BUSY;
                    }
                }
            }

            return tagID.ToString();
        }


        /// <summary>
        /// 接続を切ります。
        /// </summary>
        public static void Disconnect()
        {
            // Close errors are ignored. DISCONNECTED is queued even when the port was already
            // null. Because locks are reentrant, ReceiveData and Reboot can call this while
            // holding _lock.
            lock (_lock)
            {
                try
                {
                    if (_com != null) { _com.Close(); }
                }
                catch { }
                _com = null;
                _eventChannel.putRequest(new DorlatixHandyEventArgs(DorlatixHandyEventArgs.EventType.DISCONNECTED, ""));
                _readerVersion = "";
            }
        }


        /// <summary>
        /// 電池電圧をmV単位で取得します。
        /// </summary>
        /// <returns>成功した場合は電圧、失敗したら-1</returns>
        public static int GetVolt()
        {
            lock (_lock)
            {
                if (_com == null || !_com.IsOpen)
                {
                    return -1;
                }
                _sendData.Clear();
                _sendData.Add( 0x0F);
                _sendData.Add( 0x01);
                SendData();
                ReceiveData();

                // A short or timed-out reply returns -1.
                if (_receiveData.Count < 8)
                {
                    return -1;
                }

                // Reads a big-endian 16-bit value: bytes 0x0C, 0xE4 give 12*256+228 = 3300.
                return _receiveData[6] * 256 + _receiveData[7];
            }
        }


        /// <summary>
        /// Handyを再起動し、Handyとの接続を切ります。
        /// </summary>
        public static void Reboot()
        {
            lock (_lock)
            {
                if (_com == null || !_com.IsOpen)
                {
                    return;
                }
                _sendData.Clear();
                _sendData.Add(0x04);
                SendData();
                ReceiveData();

                // If the monitor is running, its next pass reconnects.
                Disconnect();
            }
        }

        /// <summary>
        /// Handyのボタンが押されているか判定します。
        /// </summary>
        /// <returns>押されている場合はTrue、それ以外はfalse</returns>
        public static bool IsButtonPushed
        {
            get
            {
                lock (_lock)
                {
                    if (_com == null || !_com.IsOpen)
                    {
                        return false;
                    }
                    _sendData.Clear();
                    _sendData.Add( 0x06);
                    SendData();
                    ReceiveData();

                    if (_receiveData.Count < 8)
                    {
                        return false;
                    }

                    // A short or missing reply reads as not pushed.
                    return (_receiveData[6] == 0x00);
                }
            }
        }


        /// <summary>
        /// Handyのランプを点滅させます。
        /// </summary>
        public static void LightFlash()
        {
            lock (_lock)
            {
                if (_com == null || !_com.IsOpen)
                {
                    return;
                }
                // Two commands are sent back to back with different second bytes; both replies are
                // discarded.
                _sendData.Clear();
                _sendData.Add( 0x05);
                _sendData.Add( 0x02);
                SendData();
                ReceiveData();
                _sendData.Clear();
                _sendData.Add( 0x05);
                _sendData.Add( 0x00);
                SendData();
                ReceiveData();
            }
        }

        /// <summary>
        /// 送信データをハンディーに送信します。
        /// </summary>
        private static void SendData()
        {
            // The frame is built in place: DLE SOM, session ID, 0x00, payload, CRC high, CRC low,
            // DLE EOM. The CRC covers session ID, 0x00 and payload. Escaping then covers those
            // bytes and the CRC, but not the outer markers, which are added afterwards.
            IncrementSessionID();

            _sendData.Insert(0, 0x00);
            _sendData.Insert(0, _sessionID);

            MakeCRC();
            CheckEscape();

            _sendData.Insert(0, SOM);
            _sendData.Insert(0, DLE);
            _sendData.Add( DLE);
            _sendData.Add( EOM);

            byte[] sendFrame = _sendData.ToArray();
            try{
                // A failed write is ignored. The following ReceiveData then times out and counts
                // toward _lostCount.
                _com.Write(sendFrame, 0, sendFrame.Length);
            }catch{}
        }

        /// <summary>
        /// ハンディーから受信したデータをバッファに格納します。
        /// </summary>
        private static void ReceiveData()
        {
            // state becomes 1 after a DLE, and an EOM in state 1 ends the frame. In an escaped DLE
            // DLE pair, the second DLE resets the state to 0. Six consecutive failed reads of
            // about 500 ms plus 100 ms each abandon the frame and leave the buffer empty.
            _receiveData.Clear();

            byte[] buff=new byte[1];
            int state = 0;
            bool isRead = true;
            int timeout=0;
            int len=0;

            while (isRead)
            {
                if (_com == null || !_com.IsOpen)
                {
                    _receiveData.Clear();
                    return;
                }
                try{
                    len = _com.Read(buff, 0, 1);
                }catch{ len = 0;}
                if (len == 1)
                {
                    timeout = 0;
                    _receiveData.Add(buff[0]);
                    if (buff[0] == DLE && state == 0)
                    { state = 1; }
                    else if (buff[0] == EOM && state == 1)
                    { isRead = false; }
                    else
                    {
                        state = 0;
                    }
                }
                else
                {
                    timeout++;
                    Thread.Sleep(100);

                    if (timeout > 5)
                    {
                        _lostCount++;
                        if (_lostCount >= 3) { Disconnect(); }
                        _receiveData.Clear();
                        return;
                    }
                }
                
                if (!isRead)
                {
                    // Frames shorter than 3 bytes or with another session ID at byte 2 are
                    // discarded, and reading goes on for the next frame.
                    if (_receiveData.Count < 3)
                    {
                        _receiveData.Clear();
                        isRead = true;
                    }
                    else if (_sessionID != _receiveData[2])
                    {
                        _receiveData.Clear();
                        isRead = true;
                    }
                }
            }
            RemoveEscape();

            // Reached only on a complete, matching frame.
            _lostCount=0;
        }


        private static void IncrementSessionID()
        {
            // The byte wraps from 255 to 0, which is skipped, so the next ID is 1.
            _sessionID++;
            if (_sessionID == 0x00)
            { _sessionID = 0x01; }
        }

        private static void CheckEscape()
        {
            // Inserts a DLE before each DLE and resumes two past the original, so each one is
            // doubled exactly once. Example: 05 10 20 becomes 05 10 10 20.
            for (int i = 0; i < _sendData.Count; i = _sendData.IndexOf(DLE, i, _sendData.Count - i) + 2)
            {
                if (_sendData.IndexOf(DLE, i, _sendData.Count - i) < 0)
                    break;
                _sendData.Insert(_sendData.IndexOf(DLE, i, _sendData.Count - i), DLE);
            }
        }

        private static void RemoveEscape()
        {
            // Works only on a complete DLE SOM … DLE EOM frame. Each DLE DLE pair is collapsed to
            // one DLE. The lone DLEs of the markers are left in place because the next byte resets
            // the flag. Example: 14 10 10 22 becomes 14 10 22.
            if (_receiveData.Count < 4)
            { return; }
            if(_receiveData[0] != DLE || _receiveData[1] != SOM)
            { return; }
            if(_receiveData[_receiveData.Count-2] != DLE || _receiveData[_receiveData.Count - 1] != EOM)
            { return; }

            bool removeFlag = false;
            for (int i = 0; i < _receiveData.Count; i++)
            {
                if (_receiveData[i] == DLE)
                {
                    if (removeFlag)
                    {
                        _receiveData.RemoveAt(i--);
                        removeFlag = false;
                    }
                    else
                    {
                        removeFlag = true;
                    }
                }
                else
                {
                    removeFlag = false;
                }
            }

        }

        private static void MakeCRC()
        {
            ushort er;
            uint crc = CRCPRELOAD;

            // Shifts each byte in most significant bit first. Bit 16 set means a 1 has left the
            // 16-bit register, so the polynomial is XORed in.
            for (int i = _sendData.Count; i > 0; i--)
            {
                for (er = 0x0080; er > 0; er = (ushort)(er >> 1))
                {
                    crc = crc << 1;
                    if ((_sendData[_sendData.Count - i] & er) > 0)
                    { crc |= 1; }
                    else
                    { crc &= 0xfffffffe; }

                    if ((crc & 0x10000) > 0)
                    {
                        crc = crc ^ CRCPOLY;
                    }

                }
            }

            // Shifts in 16 zero bits to flush the register. Only the low 16 bits are used, and
            // they are appended high byte first.
            for (int i = 16; i > 0; i--)
            {
                crc = crc << 1;
                if ((crc & 0x10000) > 0)
                {
                    crc = crc ^ CRCPOLY;
                }
            }

            _sendData.Add( (byte)((crc & 0xff00) >> 8));
            _sendData.Add( (byte)(crc & 0x00ff));
        }
    }
}
