/*
 * Drives one or more RFID readers over serial ports and turns their text replies into .NET events.
 * DOTR_Util is the public entry point: it keeps one ReaderManager per opened port and turns each
 * public call into a fixed series of commands, run one at a time. ReaderManager writes a command's
 * bytes, then blocks the caller on an AutoResetEvent until the command reports completion or a
 * 3000 ms receive timer fires. Incoming bytes are buffered, cut into CRLF- or prompt-terminated
 * chunks and handed to the current command, except trigger, clock and online notices. Completion
 * events update the cached connection and power state and are then passed on synchronously to
 * reader_ReaderEvent, which maps them to the public events and can drop repeated EPCs. Calls that
 * take no port act on the reader with the latest connection time.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using System.IO.Ports;
using System.Threading;
using AlreLor.UHF_RFID.DOTR_WIN32.Properties;

namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// DOTRリーダ用クラスライブラリ
    /// </summary>
    public sealed class DOTR_Util
    {
        #region リーダ管理用クラス
        /// <summary>
        /// リーダ管理用クラス
        /// </summary>
        internal class ReaderManager
        {
            #region フィールド
            private SerialPort _port;                //通信用ポート
            private CommandBase _lastCommand;        //最終コマンド
            private Timer _receiveTimer;             //受信用のタイマオブジェクト
            private TimerCallback _receiveMethod;    //受信用のコールバックメソッド
            /// <summary>
            /// Set to true right after each command is written, and set back to false by any
            /// DataReceived event; the receive timer aborts the command only if it is still true.
            /// </summary>
            private bool _isReceiveTimeout;          //受信タイムアウトフラグ
            private Timer _checkLostTimer;           //リンク切監視用のタイマオブジェクト
            private TimerCallback _checkLostMethod;  //リンク切監視用のコールバックメソッド
            /// <summary>
            /// Keeps CheckLostCallback from raising more than one LinkLost; it is cleared again
            /// only when an online command completes while connected.
            /// </summary>
            private bool _isLostRaised;              //リンク切イベント発生フラグ
            /// <summary>
            /// Stored in UTC. GetLastConnectedPort compares this value, and InventoryTag passes it
            /// to the inventory command.
            /// </summary>
            private DateTime _connectedTime;         //リーダ接続日時
            private bool _isConnect;                 //リーダ接続中フラグ
            private int _maxRadioPower;              //送信電力の最大値
            /// <summary>
            /// Never read from the reader directly: it is derived as _maxRadioPower minus the
            /// reported or requested decrease, so it is only meaningful once the maximum has been
            /// fetched.
            /// </summary>
            private int _currentRadioPower;          //送信電力の現在値
            /// <summary>
            /// Cleared under _syncObj before each send and written under the same lock by the
            /// completion handler, so a caller that reads LastCommandEvent after RunCommand gets
            /// this command's result, or null if none arrived.
            /// </summary>
            private DOTREventArgs _lastCommandEvent; //最終コマンドイベント

            //リーダ受信用のバッファ
            private string _readBuffer = string.Empty;
            #endregion

            #region 定数定義
            //リーダメッセージ(プロンプト)
            private const string CST_MESSAGE_PROMPT = "$>";
            //リーダメッセージ(コマンド終了)
            protected const string CST_MESSAGE_END = "end=";
            //リーダメッセージ(トリガ変更)
            private const string CST_MESSAGE_TRIGGER = "$trigger=";
            //リーダメッセージ(オンライン)
            private const string CST_MESSAGE_ONLINE = "$online=";
            //リーダメッセージ(リーダ時計)
            private const string CST_MESSAGE_TIME = "$time=";
            #endregion

            #region リーダイベント(内部用)
            /// <summary>リーダイベントハンドラ(内部用)</summary>
            internal event ReaderEventHandler ReaderEvent;

            /// <summary>
            /// リーダイベント(内部用)を起動するためのメソッド
            /// </summary>
            /// <param name="sender">送信元のオブジェクト</param>
            /// <param name="e">発生したイベント</param>
            private void OnReaderEvent(object sender, DOTREventArgs e)
            {
                // Handlers run on whatever thread raised the event: the thread that raised the
                // command's completion for command results, or a thread-pool thread for trigger
                // and link-lost notices.
                if (ReaderEvent != null)
                    ReaderEvent(sender, e);
            }

            /// <summary>
            /// リーダイベント(内部用)を起動するスレッドプール用のメソッド
            /// </summary>
            /// <param name="obj">パラメータ(送信元とイベント情報の配列)</param>
            private void ReaderWorker(object obj)
            {
                // Expects the two-element array [sender, args] built by every caller in this
                // class; any other shape throws a cast or index exception on the worker thread.
                object[] parametersArray = (object[])obj;
                object sender = parametersArray[0];
                DOTREventArgs e = (DOTREventArgs)parametersArray[1];
                OnReaderEvent(sender, e);
            }
            #endregion

            #region οコンストラクタ
            /// <summary>
            /// Guards _lastCommandEvent and the abort in ReceiveTimeoutCallback against the serial
            /// receive thread and the timer thread.
            /// </summary>
            private object _syncObj = new object();       //同期オブジェクト
            /// <summary>
            /// Starts unsignaled. RunCommand waits on it, and both the completion handler and the
            /// receive timer callback set it; being auto-reset, each Set releases one wait.
            /// </summary>
            private AutoResetEvent _resetEvent = new AutoResetEvent(false);      //コマンド終了待機用イベントハンドラ

            /// <summary>
            /// リーダ管理用クラスのコンストラクタ
            /// </summary>
            /// <param name="portNo">使用するポートNo</param>
            public ReaderManager(string portNo)
            {
                //引数チェック
                if (portNo == string.Empty)
                    throw new ArgumentNullException(Resources.IDS_ERR_EMPTY_PORTNO);

                //ポートオブジェクトを作成
                _port = new SerialPort(portNo, 115200, Parity.None, 8, StopBits.One);
                // All reception goes through this handler and the _readBuffer it fills; nothing in
                // the class calls ReadLine or ReadTo.
                _port.DataReceived += new SerialDataReceivedEventHandler(_port_DataReceived);
                // Received bytes are decoded as ASCII before the parser sees them, so any byte
                // above 0x7F reaches the parser as '?'.
                _port.Encoding = Encoding.ASCII;
                // CRLF is used three ways: as the parser's line delimiter, as the terminator given
                // to each command through command.NewLine, and as the bare keep-alive probe
                // written by CheckLostCallback.
                _port.NewLine = "\r\n";
                _port.DtrEnable = true;
                _port.RtsEnable = true;
                // Read calls in the handler only ask for BytesToRead, so the write timeout matters
                // more: a write that cannot finish within 2000 ms throws, which RunCommand treats
                // as an aborted command and CheckLostCallback treats as a lost link.
                _port.ReadTimeout = 2000;
                _port.WriteTimeout = 2000;
                //ポートを開く
                _port.Open();
                //リーダ接続日時を記憶
                _connectedTime = DateTime.Now.ToUniversalTime();

                //受信監視用のタイマとコールバックメソッドを作成
                this._receiveMethod = new TimerCallback(this.ReceiveTimeoutCallback);
                // Created disabled (Infinite due time). RunCommand arms it as a 3000 ms one-shot
                // after each send and disables it once the wait ends.
                this._receiveTimer = new Timer(this._receiveMethod, null, Timeout.Infinite, Timeout.Infinite);

                //リンク切監視用のタイマとコールバックメソッドを作成
                this._checkLostMethod = new TimerCallback(this.CheckLostCallback);
                // Also created disabled; it is armed for 1000 ms only when an online command
                // completes while connected, and each successful probe re-arms it.
                this._checkLostTimer = new Timer(this._checkLostMethod, null, Timeout.Infinite, Timeout.Infinite);

            }
            #endregion

            #region ν受信イベント
            /// <summary>
            /// データ受信イベントを処理
            /// </summary>
            /// <param name="sender">送信元のオブジェクト</param>
            /// <param name="e">発生したイベント</param>
            private void _port_DataReceived(object sender, SerialDataReceivedEventArgs e)
            {
                //受信タイムアウトフラグをクリア
                _isReceiveTimeout = false;
                //受信データを読み込む
                byte[] buffer = new byte[_port.BytesToRead];
                // Reads only the bytes available now, so a reply can be split across several
                // events; the text is appended to _readBuffer and assembled there.
                _port.Read(buffer, 0, buffer.Length);
                //受信バッファに追加
                _readBuffer += _port.Encoding.GetString(buffer, 0, buffer.Length);

                //コマンド未実行の場合は処理なし
                if (_lastCommand == null)
                    return;

                //以下の受信処理をバッファ内に行単位のデータが残らなくなるまで実行する。
                //これは、native APIモードで複数のトリガイベント情報が短時間に送られてくると
                //行単位でメッセージを認識するタイミングよりも速く情報を取得できるため。
                int removeLength;
                // Drains every complete chunk now in the buffer. Example: "abc\r\n$>" gives "abc"
                // in the first pass (the CRLF is found at index 3, so 5 characters are removed),
                // then "$>" in the second, and the third pass finds nothing and returns. Bytes
                // that arrive before any command has run stay buffered and are parsed after the
                // next event that comes with a current command.
                do
                {
                    removeLength = -1;
                    string find = string.Empty;
                    // CRLF takes priority even when a prompt occurs earlier: "$>x\r\n" yields the
                    // single message "$>x", not "$>" followed by "x".
                    if ((removeLength = _readBuffer.IndexOf(_port.NewLine)) >= 0)
                        //受信バッファ内に改行コードを見つけたら処理
                        find = _port.NewLine;
                    else if ((removeLength = _readBuffer.IndexOf(CST_MESSAGE_PROMPT)) >= 0)
                        //受信バッファ内に行末コードを見つけたら処理
                        find = CST_MESSAGE_PROMPT;
                    // Leftover text without a terminator stays in _readBuffer for the next event.
                    // A found terminator always leaves removeLength at 0 or more, so the loop ends
                    // only through this return.
                    if (find == string.Empty)
                        return;
                    //受信バッファ内にあるメッセージを取得
                    string message = _readBuffer.Substring(0, removeLength + find.Length);
                    //受信バッファから取得したメッセージを削除
                    _readBuffer = _readBuffer.Remove(0, removeLength + find.Length);

                    //メッセージ内の改行コードは削除
                    message = message.Replace(_port.NewLine, string.Empty);

                    // Chunks containing "end=" go neither to the trigger handling nor to
                    // AnalyzeMessage; they are dropped here after being removed from the buffer.
                    if (message.IndexOf(CST_MESSAGE_END) < 0)
                    {
                        //メッセージ内に行末の文言を含んでいない場合

                        if (message.IndexOf(CST_MESSAGE_TRIGGER) >= 0)
                        {
                            //トリガ変更情報の場合

                            TriggerChangedEventArgs args = new TriggerChangedEventArgs();
                            // The port name and success flag are filled in here because this event
                            // does not pass through _command_CommandEvent, which stamps them for
                            // command results.
                            args.PortNo = _port.PortName;    //使用ポート番号
                            args.IsSuccess = true;           //成否フラグ

                            // Strips the prefix so that only the state remains: "$trigger=1"
                            // becomes "1" and sets Trigger to true; any other remainder, for
                            // example "0", gives false.
                            message = message.Replace(CST_MESSAGE_TRIGGER, string.Empty);
                            args.Trigger = (message == "1");  //トリガ変更情報(True:引かれた/False:離された)

                            //リーダイベントを発生させる
                            object[] parametersArray = new object[] { this, args };
                            WaitCallback callBack = new WaitCallback(ReaderWorker);
                            // Raised on a thread-pool thread so that subscriber code does not hold
                            // up the receive loop; several queued trigger events may run
                            // concurrently, so their order is not guaranteed.
                            ThreadPool.QueueUserWorkItem(callBack, parametersArray);
                        }
                        else if (message.IndexOf(CST_MESSAGE_TIME) >= 0 ||
                                    message.IndexOf(CST_MESSAGE_ONLINE) >= 0)
                        {
                            //通信監視情報または時刻合せ情報の場合は何もしない。
                        }
                        else
                        {
                            //最終コマンドの分類メソッドへ
                            _lastCommand.AnalyzeMessage(message);
                        }
                    }
                } while (removeLength >= 0);
            }
            #endregion

            #region コマンド完了イベント
            /// <summary>
            /// コマンド完了イベントを処理
            /// </summary>
            /// <param name="sender">送信元のオブジェクト</param>
            /// <param name="e">発生したイベント</param>
            private void _command_CommandEvent(object sender, DOTREventArgs e)
            {
                // Every command result is stamped with this manager's port before it is stored or
                // forwarded, so the public events can report which reader sent it.
                e.PortNo = _port.PortName;

                // Pairs with the locks in RunCommand and in the LastCommandEvent getter, so
                // readers see either null or a whole event.
                lock (_syncObj)
                {
                    _lastCommandEvent = e;
                }

                // Exact type comparison: a subclass of one of these argument types matches none of
                // the branches below, though it is still stored and forwarded.
                Type commandEventType = e.GetType();
                if (commandEventType == typeof(OpenEventArgs))
                {
                    // 接続成功
                    _isConnect = e.IsSuccess;
                }
                else if (commandEventType == typeof(DislinkEventArgs))
                {
                    // 切断
                    _isConnect = false;
                    //リンク切監視停止
                    _checkLostTimer.Change(Timeout.Infinite, Timeout.Infinite);
                }
                else if (commandEventType == typeof(GetMaxRadioPowEventArgs))
                {
                    // 最大送信電力取得
                    GetMaxRadioPowEventArgs commandEvent = (GetMaxRadioPowEventArgs)e;
                    // Cached for later derivation; until a max-power command completes it stays 0,
                    // and GetMaxRadioPower returns that.
                    _maxRadioPower = commandEvent.MaxPower;
                }
                else if (commandEventType == typeof(GetRadioPowEventArgs))
                {
                    // 送信電力の減少量取得
                    GetRadioPowEventArgs commandEvent = (GetRadioPowEventArgs)e;
                    // The reader reports a decrease, not an absolute power. Example: with a
                    // maximum of 30 and a decrease of 5, the current power is stored as 25. This
                    // depends on the maximum having been fetched first, which is why Connect runs
                    // CmdGetMaxPow before CmdGetRadioPow.
                    _currentRadioPower = _maxRadioPower - commandEvent.CurrentDecreaseDecibel;
                }
                else if (commandEventType == typeof(SetRadioPowEventArgs))
                {
                    // 送信電力の減少量を設定
                    SetRadioPowEventArgs commandEvent = (SetRadioPowEventArgs)e;
                    // The same derivation from the setting that was sent: a maximum of 30 with a
                    // setting of 10 stores 20.
                    _currentRadioPower = _maxRadioPower - commandEvent.SettingDecibel;
                }
                else if (commandEventType == typeof(OnlineEventArgs))
                {
                    //オンラインモード設定完了
                    if (_isConnect)
                    {
                        //リンク切監視開始
                        _checkLostTimer.Change(1000, Timeout.Infinite);
                        // Re-arms loss reporting, so a link loss after a later online command can
                        // be reported again.
                        _isLostRaised = false;
                    }
                }
                else if (commandEventType == typeof(DefaultEventArgs))
                {
                    //User0プロファイルに戻った場合
                    _checkLostTimer.Change(Timeout.Infinite, Timeout.Infinite);
                }

                //リーダイベントを発生させる
                object[] paramArray = new object[] { this, e };
                // Called directly, not queued: the public event handlers run before
                // _resetEvent.Set below, so the thread blocked in RunCommand resumes only after
                // the subscribers return.
                ReaderWorker(paramArray);

                //WaitOnで待っている箇所を解除する。
                _resetEvent.Set();
            }
            #endregion

            #region ⑩コールバックメソッド
            /// <summary>
            /// 受信監視用のコールバックメソッド
            /// </summary>
            /// <param name="o">オブジェクト</param>
            private void ReceiveTimeoutCallback(object o)
            {
                //受信タイムアウトの場合
                if (this._isReceiveTimeout)
                {
                    // The abort only happens when no data at all arrived since the command was
                    // sent, because any received data clears the flag. The abort's event wakes the
                    // caller, after the command's result is in place.
                    lock (_syncObj)
                    {
                        //最終コマンドを中断
                        _lastCommand.AbortCommand();
                        // Cleared after the abort. When data did arrive, the else branch instead
                        // wakes the waiter once the 3000 ms one-shot expires, whether or not the
                        // command has finished; later replies still reach the same command's
                        // AnalyzeMessage until RunCommand replaces it.
                        _isReceiveTimeout = false;
                    }
                }
                else
                    //受信完了を通知する
                    this._resetEvent.Set();
            }

            /// <summary>
            /// リンク切監視用のコールバックメソッド
            /// </summary>
            /// <param name="o">オブジェクト</param>
            private void CheckLostCallback(object o)
            {
                // Probes only while connected and while no loss has been reported; otherwise the
                // one-shot timer is simply not re-armed and polling stops.
                if (_isConnect && !_isLostRaised)
                {

                    try
                    {
                        // A bare CRLF is the probe. A failed write, such as on a closed or
                        // vanished port or after the 2000 ms write timeout, counts as link loss.
                        // On success the timer is re-armed, giving a poll roughly every second,
                        // and whatever the reader sends back is parsed like any other input.
                        _port.Write(_port.NewLine);
                        //リンク切監視開始
                        _checkLostTimer.Change(1000, Timeout.Infinite);
                    }
                    catch
                    {
                        // Checked again inside the catch so that only one LinkLost is raised, even
                        // if a probe fails after the flag has been set.
                        if (_isLostRaised)
                            return;
                        //リンク切イベント発生フラグをON
                        _isLostRaised = true;

                        // Close on another thread sets _port to null, and reading PortName would
                        // then throw inside this catch block.
                        if (_port != null)
                        {
                            //リーダイベントを発生させる
                            LinkLostEventArgs e = new LinkLostEventArgs();
                            e.PortNo = _port.PortName;
                            e.IsSuccess = true;
                            object[] paramArray =
                                new object[] { this, e };
                            WaitCallback callBack = new WaitCallback(ReaderWorker);
                            // Queued to the thread pool, like trigger events, so LinkLost reaches
                            // subscribers on a pool thread.
                            ThreadPool.QueueUserWorkItem(callBack, paramArray);
                        }
                    }
                }
            }
            #endregion

            #region ι通信ポート管理
            /// <summary>
            /// ポートを閉じる
            /// </summary>
            internal void Close()
            {
                // Every exception is swallowed, so Close can be called on a port that is already
                // closed or, after _port has been set to null, without throwing.
                try
                {
                    // A new delegate for the same method and target compares equal, so this
                    // removes the handler added in the constructor.
                    _port.DataReceived -= new SerialDataReceivedEventHandler(_port_DataReceived);
                    _port.Close();
                    _port.Dispose();
                    // After this the manager is unusable: PortNo and any RunCommand throw
                    // NullReferenceException, which is why callers also remove it from _readers.
                    _port = null;
                }
                catch
                {
                }
            }
            #endregion

            #region コマンドの実行
            /// <summary>
            /// コマンドの実行
            /// </summary>
            /// <param name="command">実行するコマンド</param>
            internal void RunCommand(CommandBase command)
            {
                // The command is told the same terminator that the parser splits on, so its
                // request and the replies use one line ending.
                command.NewLine = _port.NewLine;
                // Built outside the try, so an exception from CreateCommand reaches the caller
                // before any state has changed.
                byte[] sendBuffer = command.CreateCommand();

                lock (_syncObj)
                {
                    // Cleared so that, if no completion arrives (for example after a timeout),
                    // callers see null instead of the previous command's result.
                    _lastCommandEvent = null;
                }

                // The previous command is unsubscribed so its late events can no longer overwrite
                // _lastCommandEvent or wake this wait.
                if (_lastCommand != null)
                    _lastCommand.CommandEvent -=
                        new CommandEventHandler(_command_CommandEvent);
                // Swapped in before the write, so the first reply bytes are already routed to the
                // new command's AnalyzeMessage.
                _lastCommand = command;
                _lastCommand.CommandEvent +=
                    new CommandEventHandler(_command_CommandEvent);

                // Any exception from the write or the wait is not rethrown: the command is aborted
                // instead, and RunCommand returns normally.
                try
                {
                    // A wake-up left from an earlier command (an extra reply or its timer) is dropped.
                    _resetEvent.Reset();
                    //コマンドを送信
                    _port.Write(sendBuffer, 0, sendBuffer.Length);
                    // Armed after the send; any received data clears it, and the timer callback
                    // then decides between aborting and simply waking the waiter.
                    _isReceiveTimeout = true;
                    //タイムアウトの監視を開始
                    _receiveTimer.Change(3000, Timeout.Infinite);
                    //_resetEvent.WaitOneでコマンド完了まで待機
                    _resetEvent.WaitOne();
                    // The timer is stopped so that it cannot wake or abort a later command.
                    _receiveTimer.Change(Timeout.Infinite, Timeout.Infinite);
                }
                catch (Exception)
                {
                    //コマンドを中断
                    command.AbortCommand();
                }
            }
            #endregion

            #region οプロパティ
            /// <summary>ポート番号</summary>
            internal string PortNo
            {
                // Throws NullReferenceException once Close has run, because _port is then null.
                get { return _port.PortName; }
            }

            /// <summary>リーダ接続日時</summary>
            internal DateTime ConnectedTime
            {
                // A UTC timestamp taken right after the port opened, not when the connection
                // sequence succeeded.
                get { return _connectedTime; }
            }

            /// <summary>リーダ接続中フラグ</summary>
            internal bool IsConnect
            {
                // Set from the success flag of the open command's result, and cleared by a dislink
                // result.
                get { return _isConnect; }
            }

            /// <summary>送信電力の最大値</summary>
            internal int MaxRadioPower
            {
                // Stays 0 until a max-power command has completed.
                get { return _maxRadioPower; }
            }

            /// <summary>送信電力の現在値</summary>
            internal int CurrentRadioPower
            {
                // Derived from the maximum as described in _command_CommandEvent; it is not a
                // value read from the device.
                get { return _currentRadioPower; }
            }

            /// <summary>最終コマンドイベント</summary>
            internal DOTREventArgs LastCommandEvent
            {
                // Read under the same lock the completion handler writes under. The result is null
                // if the last command produced no completion.
                get
                {
                    DOTREventArgs e;
                    lock (_syncObj)
                    {
                        e = _lastCommandEvent;
                    }
                    return e;
                }
            }

            /// <summary>コマンド終了待機用イベントハンドラ</summary>
            internal AutoResetEvent ResetEvent
            {
                // Exposes the same event RunCommand waits on; a Set from outside releases a
                // pending wait early.
                get { return _resetEvent; }
            }
            #endregion
        }
        #endregion

        #region リーダイベントハンドラ

        /// <summary>
        /// リーダ接続イベントハンドラ
        /// </summary> 
        public delegate void ConnectedEventHandler(string portNo);

        /// <summary>
        /// リーダ切断イベントハンドラ
        /// </summary>
        public delegate void DisconnectedEventHandler(string portNo);

        /// <summary>
        /// タグ検出イベントハンドラ
        /// </summary>
        public delegate void InventoryEPCEventHandler(string portNo, string epc);

        /// <summary>
        /// リンク切断イベントハンドラ
        /// </summary>
        public delegate void LinkLostEventHandler(string portNo);

        /// <summary>
        /// タグ読込イベントハンドラ
        /// </summary>
        public delegate void ReadTagDataEventHandler(string portNo, string data, string epc);

        /// <summary>
        /// トリガ情報変更イベントハンドラ
        /// </summary>
        public delegate void TriggerChangedEventHandler(string portNo, bool trigger);

        /// <summary>
        /// メモリ一括転送イベントハンドラ
        /// </summary>
        public delegate void UploadTagDataEventHandler(string portNo, string data);

        /// <summary>
        /// タグ書込イベントハンドラ
        /// </summary>
        public delegate void WriteTagDataEventHandler(string portNo, string epc);
        #endregion

        #region リーダイベント定義

        /// <summary>リーダ接続イベント</summary>
        public event ConnectedEventHandler Connected;

        /// <summary>
        /// リーダ接続イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        private void OnConnect(string portNo)
        {
            // Raised synchronously on the thread that called Connect, after the whole connection
            // sequence has finished.
            if (Connected != null)
                Connected(portNo);
        }

        /// <summary>リーダ切断イベント</summary>
        public event DisconnectedEventHandler Disconnected;

        /// <summary>
        /// リーダ切断イベント用起動メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        private void OnDisConnect(string portNo)
        {
            // Runs on the thread that raised the dislink result, so RunCommand in Disconnect waits
            // until these handlers return.
            if (Disconnected != null)
                Disconnected(portNo);
        }

        /// <summary>タグ検出イベント</summary>
        public event InventoryEPCEventHandler InventoryEPC;

        /// <summary>
        /// タグ検出イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="epc">EPCコード</param>
        private void OnInventoryEPC(string portNo, string epc)
        {
            // When IsNoRepeat is on, this is reached only for EPCs not yet in _accessEPCList.
            if (InventoryEPC != null)
                InventoryEPC(portNo, epc);
        }

        /// <summary>トリガ情報変更イベント</summary>
        public event TriggerChangedEventHandler TriggerChanged;

        /// <summary>
        /// トリガ情報変更イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="trigger">トリガ情報</param>
        private void OnTriggerChanged(string portNo, bool trigger)
        {
            // Reached from a thread-pool thread, because trigger notices are queued by
            // _port_DataReceived.
            if (TriggerChanged != null)
                TriggerChanged(portNo, trigger);
        }

        /// <summary>リンク切断イベント</summary>
        public event LinkLostEventHandler LinkLost;

        /// <summary>
        /// リンク切断イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        private void OnLinkLost(string portNo)
        {
            // Reached from a thread-pool thread queued by CheckLostCallback when a probe write
            // fails.
            if (LinkLost != null)
                LinkLost(portNo);
        }

        /// <summary>タグ読込イベント</summary>
        public event ReadTagDataEventHandler ReadTagData;

        /// <summary>
        /// タグ読込イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="data">タグより読み出したデータ</param>
        /// <param name="epc">EPCコード</param>
        private void OnReadTagData(string portNo, string data, string epc)
        {
            // Receives the data and EPC exactly as the read result carries them.
            if (ReadTagData != null)
                ReadTagData(portNo, data, epc);
        }

        /// <summary>タグ書込イベント</summary>
        public event WriteTagDataEventHandler WriteTagData;

        /// <summary>
        /// タグ書込イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="epc">EPCコード</param>
        private void OnWriteTagData(string portNo, string epc)
        {
            // Reports only the EPC of the tag written, with no data.
            if (WriteTagData != null)
                WriteTagData(portNo, epc);
        }

        /// <summary>メモリー一括転送イベント</summary>
        public event UploadTagDataEventHandler UploadTagData;

        /// <summary>
        /// メモリ一括転送イベント起動用メソッド
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="data">タグより読み出したデータ</param>
        private void OnUploadTagData(string portNo, string data)
        {
            // Upload results are never filtered for repeats.
            if (UploadTagData != null)
                UploadTagData(portNo, data);
        }
        #endregion

        #region οフィールド
        /// <summary>
        /// One manager per opened port, in connection order. The list is not locked, so calls from
        /// several threads must be serialized by the caller.
        /// </summary>
        private List<ReaderManager> _readers = new List<ReaderManager>();  //リーダ管理用クラスのリスト
        /// <summary>
        /// When false, Connect refuses a second port while any reader is in the list.
        /// </summary>
        private bool _isMultiReader;                                       //複数リーダ使用時にTrue
        /// <summary>
        /// Off by default; when on, repeated EPCs are dropped for inventory, read and write
        /// results.
        /// </summary>
        private bool _isNoRepeat;                                          // 同一Tag情報が複数回でた場合は通知イベント起動をしない場合 True

        /// <summary>
        /// EPC keys already reported, shared by all readers and all three filtered event kinds,
        /// locked on the list itself. Only ClearAccessEPCList empties it.
        /// </summary>
        private List<string> _accessEPCList = new List<string>();

        #endregion

        #region コンストラクタ
        /// <summary>
        /// DOTR_Utilクラスのコンストラクタ
        /// </summary>
        public DOTR_Util()
        {
            // Single-reader mode: a second Connect to another port fails and returns false.
            _isMultiReader = false;
        }

        /// <summary>
        /// DOTR_Utilクラスのコンストラクタ
        /// </summary>
        /// <param name="isMultiReader">複数リーダ使用時にTrue</param>
        public DOTR_Util(bool isMultiReader)
        {
            // Passing true allows one ReaderManager per port, and calls without a port then target
            // the most recently connected reader.
            _isMultiReader = isMultiReader;
        }
        #endregion

        /// <summary>
        /// リーダからイベントが来た時に呼ばれるメソッド
        /// リーダ処理時の必要な処理
        /// リーダイベントをTssイベントに書き直して上位に発生させる
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void reader_ReaderEvent(object sender, DOTREventArgs e)
        {
            //リーダ接続イベントの場合は処理なし
            if (e.GetType() == typeof(OpenEventArgs))
                return;

            // Results are dispatched by exact runtime type; types not listed here, such as power
            // or version results, raise no public event.
            if (e.GetType() == typeof(DislinkEventArgs))
            {
                // リーダ切断イベント起動
                OnDisConnect(e.PortNo);
            }
            else if (e.GetType() == typeof(InventoryEventArgs))
            {
                //タグ情報取得イベント起動
                InventoryEventArgs inventoryEventArgs =
                    (InventoryEventArgs)e;

                // Repeat filtering for inventory results uses only the part of the EPC text before
                // the first comma as its key.
                if (_isNoRepeat)
                {
                    string work = inventoryEventArgs.EPC;
                    // Example: "3000ABCD,-55" is keyed as "3000ABCD"; an EPC with no comma is used
                    // whole.
                    int i = work.IndexOf(",");
                    if (i >= 0)
                    {
                        work = work.Substring(0, work.IndexOf(","));
                    }

                    // Locked because results may come from several readers' receive threads and
                    // from ClearAccessEPCList on the caller's thread.
                    lock (_accessEPCList)
                    {
                        // Already reported: the event is dropped, and the caller never learns it
                        // was seen again.
                        if (_accessEPCList.Contains(work))
                            return;

                        _accessEPCList.Add(work);
                    }
                }

                // The full, untrimmed EPC text is still passed to subscribers.
                OnInventoryEPC(inventoryEventArgs.PortNo, inventoryEventArgs.EPC);
            }
            else if (e.GetType() == typeof(ReadTagEventArgs))
            {
                //タグ情報読込イベント起動
                ReadTagEventArgs readTagEventArgs = (ReadTagEventArgs)e;
                // Read results are keyed on the whole EPC string without comma trimming. Because
                // the list is shared, an exactly matching key recorded by an inventory result also
                // suppresses the read.
                if (_isNoRepeat)
                {
                    lock (_accessEPCList)
                    {
                        // An EPC already present means the read data is discarded, even if the
                        // data differs from the first time.
                        if (_accessEPCList.Contains(readTagEventArgs.EPC))
                            return;

                        _accessEPCList.Add(readTagEventArgs.EPC);
                    }
                }

                // Reached only for first-seen EPCs while IsNoRepeat is on, and for every result
                // otherwise.
                OnReadTagData(readTagEventArgs.PortNo, readTagEventArgs.Data, readTagEventArgs.EPC);
            }
            else if (e.GetType() == typeof(WriteTagEventArgs))
            {
                //タグ情報書込イベント起動
                WriteTagEventArgs writeTagEventArgs = (WriteTagEventArgs)e;
                // Write results use the same shared list, so a tag already inventoried or read
                // suppresses its write notice while filtering is on.
                if (_isNoRepeat)
                {
                    lock (_accessEPCList)
                    {
                        // Exact string match, so differing case or extra suffixes count as new
                        // tags.
                        if (_accessEPCList.Contains(writeTagEventArgs.EPC))
                            return;

                        _accessEPCList.Add(writeTagEventArgs.EPC);
                    }
                }

                // Subscribers learn only which EPC was written.
                OnWriteTagData(writeTagEventArgs.PortNo, writeTagEventArgs.EPC);
            }
            else if (e.GetType() == typeof(UploadMemoryTagEventArgs))
            {
                //タグ情報メモリ一括転送イベント起動
                UploadMemoryTagEventArgs uploadMemoryTagEventArgs = (UploadMemoryTagEventArgs)e;

                // Passed through unfiltered regardless of IsNoRepeat.
                OnUploadTagData(uploadMemoryTagEventArgs.PortNo, uploadMemoryTagEventArgs.Data);
            }
            else if (e.GetType() == typeof(TriggerChangedEventArgs))
            {
                //トリガ情報変更イベント起動
                TriggerChangedEventArgs triggerChangedEventArgs = (TriggerChangedEventArgs)e;

                // The port comes from the args set in _port_DataReceived, not from
                // _command_CommandEvent.
                OnTriggerChanged(e.PortNo, triggerChangedEventArgs.Trigger);
            }
            else if (e.GetType() == typeof(LinkLostEventArgs))
            {
                //リンク切イベント起動
                OnLinkLost(e.PortNo);
            }
        }

        #region οリーダに対するコマンド

        /// <summary>
        /// リーダ接続
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool Connect(string portNo)
        {
            // Every failure, including a port that will not open or the single-reader refusal,
            // ends in the catch and returns false.
            try
            {
                //リーダ管理用オブジェクトを資源リストから取得する
                ReaderManager _readerManager = GetReaderManager(portNo);

                //リーダ管理用オブジェクトが取得できなかった場合は作成する
                if (_readerManager == null)
                {
                    // In single-reader mode a different port is refused while any reader is held.
                    // The same port was already found above and skips this branch.
                    if (!_isMultiReader && _readers.Count > 0)
                    {
                        // The message names the port already in use, taken from the first list
                        // entry.
                        string msg = string.Format(Resources.IDS_ERR_MULTICONNECT, _readers[0].PortNo);
                        // Caught below; since this port was never added, the cleanup loop finds
                        // nothing and the existing reader stays connected.
                        throw new ArgumentException(msg);
                    }

                    //リーダ管理用オブジェクトを指定したポートに対して作る
                    _readerManager = new ReaderManager(portNo);

                    //リーダ管理用オブジェクトのreaderEventを購読
                    _readerManager.ReaderEvent +=
                        new ReaderEventHandler(reader_ReaderEvent);

                    //リーダ管理用オブジェクトをリストに追加
                    _readers.Add(_readerManager);

                    //リーダを開くコマンド初期化後実行
                    //リーダを開くコマンド初期化
                    CmdOpen cmdOpen = new CmdOpen();
                    //リーダを開くコマンド実行
                    _readerManager.RunCommand(cmdOpen);
                    // Only a newly created manager is opened. For a port already in the list, this
                    // block is skipped and only the sequence below runs again.
                    System.Threading.Thread.Sleep(500);
                }

                // リーダの接続状態取得
                bool retValue = _readerManager.IsConnect;

                // A stop command separates each step. The order matters: the max-power command
                // must complete before the radio-power command, because the current power is
                // derived from the maximum, and the online command comes last so that its result
                // can start link-loss monitoring while connected.
                if (retValue)
                {
                    //リーダ停止、リーダ時計合せ、リーダ停止、
                    //最大送信電力取得、リーダ停止、現在の送信電力取得をし
                    //オンラインを実施する

                    // リーダ停止
                    //リーダを止めるコマンド初期化
                    CmdStop cmdStop = new CmdStop();

                    //リーダを止めるコマンド実行
                    _readerManager.RunCommand(cmdStop);

                    // リーダ時計合せ
                    //リーダ時計合せコマンド初期化後実行
                    CmdSetTime cmdSetTime = new CmdSetTime();

                    //リーダ時計合せコマンド実行
                    _readerManager.RunCommand(cmdSetTime);

                    // リーダ停止
                    cmdStop = new CmdStop();

                    //リーダを止めるコマンド実行
                    _readerManager.RunCommand(cmdStop);

                    // 最大送信電力取得
                    //最大送信電力取得コマンド初期化後実行
                    CmdGetMaxPow cmdGetMaxPow = new CmdGetMaxPow();

                    //最大送信電力取得コマンド実行
                    _readerManager.RunCommand(cmdGetMaxPow);

                    // リーダ停止
                    cmdStop = new CmdStop();

                    //リーダを止めるコマンド実行
                    _readerManager.RunCommand(cmdStop);

                    // 送信電力の減少量取得
                    //送信電力の減少量取得コマンド初期化後実行
                    CmdGetRadioPow cmdGetRadioPow = new CmdGetRadioPow();

                    //送信電力の減少量取得コマンド実行
                    _readerManager.RunCommand(cmdGetRadioPow);

                    // リーダ停止
                    cmdStop = new CmdStop();

                    //リーダを止めるコマンド実行
                    _readerManager.RunCommand(cmdStop);

                    // オンライン
                    //オンラインコマンド初期化
                    CmdOnline cmdOnline = new CmdOnline();
                    //最大受信待ち時間を60秒に設定
                    cmdOnline.Timeout = 6000;

                    //オンラインコマンド実行
                    _readerManager.RunCommand(cmdOnline);

                    // Calling Connect again for a port that is already connected repeats this
                    // whole sequence and raises Connected again.
                    System.Threading.Thread.Sleep(300);

                    //リーダ接続完了した場合はリーダ接続のイベントを発生
                    OnConnect(portNo);
                }
                else
                {
                    //リーダ接続完了できなかった場合は
                    //リーダとのコネクションを閉じる
                    _readerManager.Close();

                    //リーダ管理用オブジェクトをリストから削除する
                    _readers.Remove(_readerManager);
                }

                // True only if the open command's result reported success; a failed open has
                // already closed and dropped the manager.
                return retValue;
            }
            catch
            {
                //リーダとのコネクションを閉じる
                for (int i = 0; i < _readers.Count; i++)
                {
                    // Plain string equality finds the manager added for this port, if the failure
                    // happened after it was added.
                    if (_readers[i].PortNo == portNo)
                    {
                        // Close swallows its own exceptions, so this cleanup cannot throw.
                        _readers[i].Close();
                        _readers.RemoveAt(i);

                        // Only the first match is removed; ports are unique in the list because
                        // Connect reuses an existing manager.
                        break;
                    }
                }
                
                // No exception reaches the caller; the cause is lost.
                return false;
            }
        }

        /// <summary>
        /// リーダ切断
        /// </summary>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool Disconnect()
        {
            // With no readers this is null, and the private overload then returns true without
            // doing anything.
            ReaderManager _readerManager = GetLastConnectedPort();

            // Targets the reader with the latest ConnectedTime, not necessarily the one connected
            // or used most recently by the caller.
            return Disconnect(_readerManager);
        }

        /// <summary>
        /// リーダ切断
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool Disconnect(string portNo)
        {
            // An unknown port gives null, which counts as already disconnected.
            ReaderManager _readerManager = GetReaderManager(portNo);

            // Delegates to the shared implementation, which always closes and removes the manager
            // it finds.
            return Disconnect(_readerManager);
        }

        /// <summary>
        /// リーダ切断
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool Disconnect(ReaderManager _readerManager)
        {
            try
            {
                // Nothing to disconnect counts as success.
                if (_readerManager == null)
                    return true;

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                //リーダ切断コマンド初期化後実行
                //リーダ切断コマンド初期化
                CmdDislink cmdDislink = new CmdDislink();
                //リーダ切断コマンド実行
                _readerManager.RunCommand(cmdDislink);

                //リーダ管理用オブジェクトのメンバ変数の_isConnectを返す
                //_isConnectがFalseならリーダ切断完了
                bool retValue = !_readerManager.IsConnect;

                // True once a dislink result has cleared _isConnect, and also for a reader that
                // never connected.
                return retValue;
            }
            catch
            {
                // Reached only by exceptions outside RunCommand, since RunCommand swallows its
                // own.
                return false;
            }
            finally
            {
                // Runs on every path, so the port is closed and the manager dropped even when the
                // reader did not confirm the dislink.
                if (_readerManager != null)
                {
                    //リーダとのコネクションを閉じる
                    _readerManager.Close();
                    //リーダ管理用オブジェクトをリストから削除する
                    _readers.Remove(_readerManager);
                }
            }
        }

        /// <summary>
        /// 接続状態を確認
        /// </summary>
        /// <returns>True:接続中 False:未接続</returns>
        public bool IsConnect()
        {
            // The no-port overload checks the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return IsConnect(_readerManager);
        }

        /// <summary>
        /// 接続状態を確認
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>True:接続中 False:未接続</returns>
        public bool IsConnect(string portNo)
        {
            // Unknown ports report false rather than throwing.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return IsConnect(_readerManager);
        }

        /// <summary>
        /// 接続状態を確認
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>True:接続中 False:未接続</returns>
        private bool IsConnect(ReaderManager _readerManager)
        {
            if (_readerManager == null)
                return false;

            // Returns the cached flag; no command is sent, so a silent link loss is not seen here.
            return _readerManager.IsConnect;
        }

        /// <summary>
        /// タグ検出
        /// </summary>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool InventoryTag(bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            ReaderManager _readerManager = GetLastConnectedPort();

            return InventoryTag(_readerManager, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ検出
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool InventoryTag(string portNo, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            ReaderManager _readerManager = GetReaderManager(portNo);

            return InventoryTag(_readerManager, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ検出
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool InventoryTag(ReaderManager _readerManager, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            try
            {
                // Thrown only to reach the catch below, which turns a missing reader into false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);
                // Pauses 500 ms after the stop before sending the inventory command.
                System.Threading.Thread.Sleep(500);

                // タグ検出
                CmdInventoryTag cmdInventoryTag = new CmdInventoryTag();
                //検出するタグ数設定
                cmdInventoryTag.IsSingleTag = singleTag;
                //マスクフラグ設定
                cmdInventoryTag.MaskFlag = maskFlag;
                //最大受信待ち時間設定
                cmdInventoryTag.Timeout = timeout;
                //リーダ接続時間設定
                cmdInventoryTag.ConnectedTime = _readerManager.ConnectedTime;

                //タグ検出コマンド実行
                _readerManager.RunCommand(cmdInventoryTag);

                // True means the command was sent and the wait ended, not that tags were found;
                // tag results reach callers only through InventoryEPC.
                return true;
            }
            catch
            {
                // Any exception, including the missing-reader case, becomes false.
                return false;
            }
        }

        /// <summary>
        /// タグ読込
        /// </summary>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool ReadTag(TagAccessParameter accessParam, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            // The no-port overload reads through the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return ReadTag(_readerManager, accessParam, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ読込
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool ReadTag(
            string portNo, TagAccessParameter accessParam, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return ReadTag(_readerManager, accessParam, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ読込
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool ReadTag(
            ReaderManager _readerManager, TagAccessParameter accessParam, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            try
            {
                // Same missing-reader pattern as InventoryTag: thrown, then caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);
                // Pauses 500 ms after the stop, as before an inventory.
                System.Threading.Thread.Sleep(500);

                // タグ読込
                CmdReadTag cmdReadTag = new CmdReadTag();
                // アクセスパラメータ設定
                cmdReadTag.AccessParam = accessParam;
                // 検出するタグ数設定
                cmdReadTag.IsSingleTag = singleTag;
                //マスクフラグ設定
                cmdReadTag.MaskFlag = maskFlag;
                //最大受信待ち時間設定
                cmdReadTag.Timeout = timeout;

                // タグ読込コマンド実行
                _readerManager.RunCommand(cmdReadTag);

                // True does not mean data was read; read results arrive through ReadTagData.
                return true;
            }
            catch
            {
                // No error detail is returned.
                return false;
            }
        }

        /// <summary>
        /// タグ書込
        /// </summary>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="writeData">書込みデータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool WriteTag(
            TagAccessParameter accessParam, string writeData, bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            // The no-port overload writes through the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return WriteTag(_readerManager, accessParam, writeData, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ書込
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="writeData">書込みデータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool WriteTag(String portNo, TagAccessParameter accessParam, string writeData,
            bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return WriteTag(_readerManager, accessParam, writeData, singleTag, maskFlag, timeout);
        }

        /// <summary>
        /// タグ書込
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="accessParam">アクセスパラメータ</param>
        /// <param name="writeData">書込みデータ</param>
        /// <param name="singleTag">検出するタグ数</param>
        /// <param name="maskFlag">マスクフラグ</param>
        /// <param name="timeout">最大受信待ち時間</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool WriteTag(ReaderManager _readerManager, TagAccessParameter accessParam, string writeData,
            bool singleTag, enMaskFlag maskFlag, uint timeout)
        {
            try
            {
                // Validation of writeData happens before anything is sent, so bad input never
                // reaches the reader.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //書込みデータチェック
                if (string.IsNullOrEmpty(writeData))
                    throw new ArgumentException("writeData", Resources.IDS_ERR_EMPTY_WRITEDATA);


                // Used only for validation; the command itself is given the original hex string.
                byte[] writedata;
                //16進数フォーマットチェック
                try
                {
                    // Odd-length text is rejected at once, because two hex digits make one byte.
                    if (writeData.Length % 2 != 0)
                        throw new FormatException();
                    // Example: "0A0B0C0D" gives 4 bytes, which is 2 words, and passes only if
                    // accessParam.WordCount is 2; "0A0B0C" gives 3 bytes and fails the word check;
                    // "0G" throws inside the conversion and becomes the format error.
                    writedata = ToBytesFromHexStr(writeData);
                }
                catch
                {
                    // Every conversion failure maps to the same format error, which the outer
                    // catch turns into false.
                    throw new ArgumentException("writeData", Resources.IDS_ERR_FORMAT_WRITEDATA);
                }

                //Word(2Byte)単位チェック
                if (writedata.Length % 2 != 0)
                    throw new ArgumentException("writeData", Resources.IDS_ERR_NOWORD_WRITEDATA);

                //アクセスパラメータで指定された書込みWord数との一致チェック
                if (writedata.Length / 2 != accessParam.WordCount)
                    throw new ArgumentException("writeData", Resources.IDS_ERR_NOMATCH_WRITEDATA);


                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);
                // Pauses 500 ms after the stop before the write command, as for reads.
                System.Threading.Thread.Sleep(500);


                // タグ書込
                CmdWriteTag cmdWriteTag = new CmdWriteTag();
                // アクセスパラメータ設定
                cmdWriteTag.AccessParam = accessParam;
                // 書込みデータ設定
                cmdWriteTag.WriteData = writeData;
                // 検出するタグ数設定
                cmdWriteTag.IsSingleTag = singleTag;
                // マスクフラグ設定
                cmdWriteTag.MaskFlag = maskFlag;
                // 最大受信待ち時間設定
                cmdWriteTag.Timeout = timeout;

                // タグ書込コマンド実行
                _readerManager.RunCommand(cmdWriteTag);

                // True means the command ran; the tags actually written are reported through
                // WriteTagData.
                return true;
            }
            catch
            {
                // Validation failures and missing readers all end here as false.
                return false;
            }
        }

        /// <summary>
        /// メモリ一括転送
        /// </summary>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool UploadMemoryTag()
        {
            // The no-port overload uses the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return UploadMemoryTag(_readerManager);
        }

        /// <summary>
        /// メモリ一括転送
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool UploadMemoryTag(String portNo)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return UploadMemoryTag(_readerManager);
        }

        /// <summary>
        /// メモリ一括転送
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool UploadMemoryTag(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);
                // Pauses 500 ms after the stop before requesting the stored data.
                System.Threading.Thread.Sleep(500);

                //メモリ一括転送コマンド実行
                _readerManager.RunCommand(new CmdUploadMemoryTag());

                // True does not confirm any data; uploaded data arrives through UploadTagData.
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// メモリ一括転送の消去
        /// </summary>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool ClearMemoryTag()
        {
            // The no-port overload clears memory on the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return ClearMemoryTag(_readerManager);
        }

        /// <summary>
        /// メモリ一括転送の消去
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool ClearMemoryTag(String portNo)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return ClearMemoryTag(_readerManager);
        }

        /// <summary>
        /// メモリ一括転送の消去
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool ClearMemoryTag(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);


                // Unlike the upload, the result is checked: if no completion arrived,
                // LastCommandEvent is null and the property access throws, which the catch turns
                // into false.
                _readerManager.RunCommand(new CmdClearMemoryTag());
                //正常終了確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 無通信設定画面表示中にOP_ENT（F1キー）ボタンでの「停止」操作を行う
        /// </summary>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool Stop()
        {
            // The no-port overload stops the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return Stop(_readerManager);
        }

        /// <summary>
        /// 無通信設定画面表示中にOP_ENT（F1キー）ボタンでの「停止」操作を行う
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool Stop(String portNo)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return Stop(_readerManager);
        }

        /// <summary>
        /// 無通信設定画面表示中にOP_ENT（F1キー）ボタンでの「停止」操作を行う
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool Stop(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                // Only a stop command is sent, with no pause and no follow-up command.
                CmdStop cmdStop = new CmdStop();
                _readerManager.RunCommand(cmdStop);

                // A stop that produced no completion leaves LastCommandEvent null, and the catch
                // returns false.
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 重複Tag許可時にEPCデータを消す。
        /// </summary>
        public void ClearAccessEPCList()
        {
            // Locks the same object as reader_ReaderEvent, so clearing cannot interleave with a
            // check-and-add.
            lock (_accessEPCList)
            {
                // After clearing, every tag is reported once more, even while IsNoRepeat stays on.
                _accessEPCList.Clear();
            }
        }
        #endregion

        #region οリーダのコマンド変更

        /// <summary>
        /// 無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻す
        /// </summary>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetDefaultParameter()
        {
            // The no-port overload resets the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetDefaultParameter(_readerManager);
        }

        /// <summary>
        /// 無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetDefaultParameter(String portNo)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetDefaultParameter(_readerManager);
        }

        /// <summary>
        /// 無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻す
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetDefaultParameter(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);


                //無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻すコマンド初期化後実行            
                //無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻すコマンド初期化
                CmdDefault cmdDefault = new CmdDefault();
                //無線/バッファのご使用の設定リーダパワーを出荷時の設定値に戻すコマンド実行
                _readerManager.RunCommand(cmdDefault);


                // Pauses 300 ms before re-entering online mode. The default result has stopped
                // link-loss monitoring, and the online result restarts it if the reader is still
                // marked connected.
                System.Threading.Thread.Sleep(300);
                
                // オンライン
                //オンラインコマンド初期化
                CmdOnline cmdOnline = new CmdOnline();
                //最大受信待ち時間を60秒に設定
                cmdOnline.Timeout = 6000;

                //オンラインコマンド実行
                _readerManager.RunCommand(cmdOnline);


                // Returns true without checking either command's result.
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// ブザ音を設定
        /// </summary>
        /// <param name="vol">ブザ音設定</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetBuzzerVolume(enBuzzerVolume vol, bool writeFlushMemory)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetBuzzerVolume(_readerManager, vol, writeFlushMemory);
        }

        /// <summary>
        /// ブザ音を設定
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="vol">ブザ音設定</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetBuzzerVolume(String portNo, enBuzzerVolume vol, bool writeFlushMemory)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetBuzzerVolume(_readerManager, vol, writeFlushMemory);
        }

        /// <summary>
        /// ブザ音を設定
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="vol">ブザ音設定</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetBuzzerVolume(ReaderManager _readerManager, enBuzzerVolume vol, bool writeFlushMemory)
        {
            try
            {
                // Both the missing reader and the Unknown volume are thrown and caught as false,
                // before any command is sent.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //ブザ音設定未知数の場合は何もしない
                if (vol == enBuzzerVolume.Unknown)
                    throw new ArgumentException("vol", Resources.IDS_ERR_VOLUME_UNKNOWN);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);


                // ブザ音設定
                CmdSetBuzzer cmdSetBuzzer = new CmdSetBuzzer();
                // ブザ音設定
                cmdSetBuzzer.BuzzerVolume = vol;
                // FM:True/RAM:False
                cmdSetBuzzer.WriteFlushMemory = writeFlushMemory;

                // ブザ音設定コマンド実行
                _readerManager.RunCommand(cmdSetBuzzer);

                //正常終了確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                // Any exception, including a null result from a command that did not complete,
                // gives false.
                return false;
            }
        }

        /// <summary>
        /// 電源OFFディレイメント設定
        /// </summary>
        /// <param name="waitSec">設計待ち時間(秒の整数）</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetPowerOffDelay(uint waitSec, bool writeFlushMemory)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetPowerOffDelay(_readerManager, waitSec, writeFlushMemory);
        }

        /// <summary>
        /// 電源OFFディレイメント設定
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="waitSec">設計待ち時間(秒の整数）</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetPowerOffDelay(string portNo, uint waitSec, bool writeFlushMemory)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetPowerOffDelay(_readerManager, waitSec, writeFlushMemory);
        }

        /// <summary>
        /// 電源OFFディレイメント設定
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="waitSec">設計待ち時間(秒の整数）</param>
        /// <param name="writeFlushMemory">FM:True/RAM:False</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetPowerOffDelay(ReaderManager _readerManager, uint waitSec, bool writeFlushMemory)
        {
            try
            {
                // Accepted waits range from 0 to 7200 seconds inclusive: 7200 is sent, while 7201
                // returns false before even the stop command is issued.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);
                //7200秒を超えて指定された場合は何もしない
                if (waitSec > 7200)
                    return false;

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // 電源OFFディレイメント設定
                CmdSetPowDelay cmdSetPowDelay = new CmdSetPowDelay();
                // 待ち時間(秒の整数）
                cmdSetPowDelay.WaitSec = waitSec;
                // FM:True/RAM:False
                cmdSetPowDelay.WriteFlushMemory = writeFlushMemory;

                // 電源OFFディレイメント設定コマンド実行
                _readerManager.RunCommand(cmdSetPowDelay);

                //完了状態確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                // Any exception, including a null result, gives false.
                return false;
            }
        }

        /// <summary>
        /// 送信出力を設定
        /// </summary>
        /// <param name="decreaseDecibel">最大出力から落とす設定する量</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetRadioPower(uint decreaseDecibel)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetRadioPower(_readerManager, decreaseDecibel);
        }

        /// <summary>
        /// 送信出力を設定
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="decreaseDecibel">最大出力から落とす設定する量</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetRadioPower(string portNo, uint decreaseDecibel)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetRadioPower(_readerManager, decreaseDecibel);
        }

        /// <summary>
        /// 送信出力を設定
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="decreaseDecibel">最大出力から落とす設定する量</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetRadioPower(ReaderManager _readerManager, uint decreaseDecibel)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //0～10の範囲外であれば何もしない
                if (decreaseDecibel > 10)
                {
                    // The range in the message is 0 to 10; the unsigned parameter cannot be
                    // negative, so only values above 10 are rejected.
                    string msg = string.Format(Resources.IDS_ERR_PARAM_OUTOFRANGE, "0", "10");
                    // Caught below, so the caller sees false, not this exception. On success, the
                    // completion handler sets the cached current power to the maximum minus this
                    // value, for example 30 − 10 = 20.
                    throw new ArgumentOutOfRangeException("decreaseDecibel", msg);
                }

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // 送信出力設定
                CmdSetRadioPow cmdSetRadioPow = new CmdSetRadioPow();
                // 減少量を設定
                cmdSetRadioPow.DecreaseDecibel = decreaseDecibel;

                // 送信出力設定コマンド実行
                _readerManager.RunCommand(cmdSetRadioPow);

                //完了状態確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                // Any exception, including a null result, gives false.
                return false;
            }
        }

        /// <summary>
        /// タグ情報取得形式設定
        /// </summary>
        /// <param name="reportTime">リーダに設定されている時計によるタイムスタンプ</param>
        /// <param name="reportRSSI">アンテナに於いてReceiveSignalStrengthIndicatorによる測定値</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetInventoryReportMode(bool reportTime, bool reportRSSI)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetInventoryReportMode(_readerManager, reportTime, reportRSSI);
        }

        /// <summary>
        /// タグ情報取得形式設定
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="reportTime">リーダに設定されている時計によるタイムスタンプ</param>
        /// <param name="reportRSSI">アンテナに於いてReceiveSignalStrengthIndicatorによる測定値</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetInventoryReportMode(string portNo, bool reportTime, bool reportRSSI)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetInventoryReportMode(_readerManager, reportTime, reportRSSI);
        }

        /// <summary>
        /// タグ情報取得形式設定
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="reportTime">リーダに設定されている時計によるタイムスタンプ</param>
        /// <param name="reportRSSI">アンテナに於いてReceiveSignalStrengthIndicatorによる測定値</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetInventoryReportMode(ReaderManager _readerManager, bool reportTime, bool reportRSSI)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);


                // The two flags choose whether a reader timestamp and a signal-strength value are
                // included in tag reports.
                CmdSetInvReport cmdSetInvReport = new CmdSetInvReport();
                cmdSetInvReport.IsReportTime = reportTime;
                cmdSetInvReport.IsReportRSSI = reportRSSI;

                // Sent after the stop; the return value is the result's success flag.
                _readerManager.RunCommand(cmdSetInvReport);

                //完了状態確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                // Any exception, including a null result, gives false.
                return false;
            }
        }

        /// <summary>
        /// タグアクセス用のマスクを設定
        /// </summary>
        /// <param name="memoryBank">メモリバンク</param>
        /// <param name="maskOffset">マスク開始位置</param>
        /// <param name="maskBits">マスクのビット数</param>
        /// <param name="maskPattern">マスクパターン</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetTagAccessMask(enMemoryBank memoryBank, uint maskOffset, uint maskBits, byte[] maskPattern)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetTagAccessMask(_readerManager, memoryBank, maskOffset, maskBits, maskPattern);
        }

        /// <summary>
        /// タグアクセス用のマスクを設定
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="memoryBank">メモリバンク</param>
        /// <param name="maskOffset">マスク開始位置</param>
        /// <param name="maskBits">マスクのビット数</param>
        /// <param name="maskPattern">マスクパターン</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetTagAccessMask(string portNo, enMemoryBank memoryBank, uint maskOffset, uint maskBits, byte[] maskPattern)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetTagAccessMask(_readerManager, memoryBank, maskOffset, maskBits, maskPattern);
        }

        /// <summary>
        /// タグアクセス用のマスクを設定
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="memoryBank">メモリバンク</param>
        /// <param name="maskOffset">マスク開始位置</param>
        /// <param name="maskBits">マスクのビット数</param>
        /// <param name="maskPattern">マスクパターン</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetTagAccessMask(ReaderManager _readerManager, enMemoryBank memoryBank, uint maskOffset, uint maskBits, byte[] maskPattern)
        {
            try
            {
                // A missing reader is thrown and caught as false.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // Bank, offset, bit count and pattern are passed on unchecked; any validation
                // happens inside the command.
                CmdSetMask cmdSetMask = new CmdSetMask();
                cmdSetMask.MemoryBank = memoryBank;
                cmdSetMask.MaskOffset = maskOffset;
                cmdSetMask.MaskBits = maskBits;
                cmdSetMask.MaskPattern = maskPattern;

                // Sent after the stop; its success flag is returned below.
                _readerManager.RunCommand(cmdSetMask);

                //完了状態確認
                return _readerManager.LastCommandEvent.IsSuccess;
            }
            catch
            {
                // Any exception, including a null result, gives false.
                return false;
            }
        }

        /// <summary>
        /// リーダが使用する周波数帯を設定する
        /// </summary>
        /// <param name="channels">周波数帯を示すチャンネルの和集合（ビット演算）</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetRadioChannel(enChannel channels)
        {
            // The no-port overload configures the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return SetRadioChannel(_readerManager, channels);
        }

        /// <summary>
        /// リーダが使用する周波数帯を設定する
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <param name="channels">周波数帯を示すチャンネルの和集合（ビット演算）</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        public bool SetRadioChannel(string portNo, enChannel channels)
        {
            // An unknown port gives null and therefore false.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return SetRadioChannel(_readerManager, channels);
        }

        /// <summary>
        /// リーダが使用する周波数帯を設定する
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <param name="channels">周波数帯を示すチャンネルの和集合（ビット演算）</param>
        /// <returns>成功ならTrue/失敗ならFalse</returns>
        private bool SetRadioChannel(ReaderManager _readerManager, enChannel channels)
        {
            try
            {
                // A missing reader is thrown and caught as false; an empty channel set then
                // returns false without sending anything.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                // 全チャンネル非指定であれば何もしない
                if (channels == enChannel.None)
                    return false;

                //リーダを止めるコマンド初期化後実行
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                //チャンネル設定
                CmdSetChannel cmdSetChannel = new CmdSetChannel();

                // Starts true and becomes false if any of the seven channel commands reports
                // failure; the loop still goes on to the remaining channels.
                bool retValue = true;
                //チャンネルを2～8に対し総当りで設定を繰り返す
                for (int i = 2; i <= 8; i++)
                {
                    // Channel number i maps to the flag named "Ch" plus i+6 in two digits: i=2
                    // gives "Ch08" and i=8 gives "Ch14". A name missing from enChannel throws, and
                    // the call returns false.
                    enChannel channel = (enChannel)Enum.Parse(typeof(enChannel),
                        "Ch" + ((i + 6).ToString("00")), false);

                    // The same command object is reused for all seven sends, with only its number
                    // and state changed.
                    cmdSetChannel.ChannelNo = i;

                    // Each channel is explicitly switched on or off. Example: Ch08|Ch10 enables
                    // numbers 2 and 4 and disables 3, 5, 6, 7 and 8.
                    if ((channels & channel) != 0)
                        cmdSetChannel.ChannelState = true;
                    else
                        cmdSetChannel.ChannelState = false;

                    // One round trip per channel, each waiting for completion or the 3000 ms
                    // receive timer.
                    _readerManager.RunCommand(cmdSetChannel);
                    // A result of another type makes this cast throw, and a null result makes the
                    // IsSuccess check below throw; either way the catch returns false and the
                    // later channels are not sent.
                    SetChannelEventArgs commandEvent =
                        (SetChannelEventArgs)_readerManager.LastCommandEvent;
                    //完了状態確認
                    if (_readerManager.LastCommandEvent.IsSuccess == false)
                        retValue = false;
                }

                // True only if every channel command reported success.
                return retValue ;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 最大送信電力の値を返す
        /// </summary>
        /// <returns>最大送信電力</returns>
        public int GetMaxRadioPower()
        {
            // The no-port overload reads the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetMaxRadioPower(_readerManager);
        }

        /// <summary>
        /// 最大送信電力の値を返す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>最大送信電力</returns>
        public int GetMaxRadioPower(String portNo)
        {
            // An unknown port gives null and therefore −1.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetMaxRadioPower(_readerManager);
        }

        /// <summary>
        /// 最大送信電力の値を返す
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>最大送信電力</returns>
        private int GetMaxRadioPower(ReaderManager _readerManager)
        {
            try
            {
                // Returns the cached maximum without sending a command; −1 means no reader was
                // found.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                // This is 0 until Connect's max-power step has completed.
                return _readerManager.MaxRadioPower;
            }
            catch
            {
                // The only failure here is the missing-reader case.
                return -1;
            }
        }

        /// <summary>
        /// 送信電力の現在値を返す
        /// </summary>
        /// <returns>送信電力の現在値</returns>
        public int GetRadioPower()
        {
            // The no-port overload reads the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetRadioPower(_readerManager);
        }

        /// <summary>
        /// 送信電力の現在値を返す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>送信電力の現在値</returns>
        public int GetRadioPower(string portNo)
        {
            // An unknown port gives null and therefore −1.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetRadioPower(_readerManager);
        }

        /// <summary>
        /// 送信電力の現在値を返す
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>送信電力の現在値</returns>
        private int GetRadioPower(ReaderManager _readerManager)
        {
            // Checked directly rather than by throwing; −1 means no reader was found.
            if (_readerManager == null)
                return -1;

            // The cached derived value; no command is sent.
            return _readerManager.CurrentRadioPower;
        }

        /// <summary>
        /// ファームバージョンを返す
        /// </summary>
        /// <returns>ファームバージョン</returns>
        public string GetFirmwareVersion()
        {
            // The no-port overload queries the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetFirmwareVersion(_readerManager);
        }

        /// <summary>
        /// ファームバージョンを返す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>ファームバージョン</returns>
        public string GetFirmwareVersion(string portNo)
        {
            // An unknown port gives null and therefore an empty string.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetFirmwareVersion(_readerManager);
        }

        /// <summary>
        /// ファームバージョンを返す
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>ファームバージョン</returns>
        private string GetFirmwareVersion(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught, so the result is an empty string.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // The version is taken from the result that the completion handler stored for this
                // command.
                _readerManager.RunCommand(new CmdGetVersion());

                // A result of another type throws on the cast, and a null result throws on the
                // property access; both end as an empty string.
                VersionEventArgs commandEvent =
                    (VersionEventArgs)_readerManager.LastCommandEvent;
                return commandEvent.Version;
            }
            catch
            {
                // An empty string is the only failure signal.
                return string.Empty;
            }
        }

        /// <summary>
        /// バッテリレベルを返す
        /// </summary>
        /// <returns>バッテリレベル</returns>
        public int GetBatteryLevel()
        {
            // The no-port overload queries the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetBatteryLevel(_readerManager);
        }

        /// <summary>
        /// バッテリレベルを返す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>バッテリレベル</returns>
        public int GetBatteryLevel(string portNo)
        {
            // An unknown port gives null and therefore −1.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetBatteryLevel(_readerManager);
        }

        /// <summary>
        /// バッテリレベルを返す
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>バッテリレベル</returns>
        private int GetBatteryLevel(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as −1.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // The level is read from the stored result after the wait ends.
                _readerManager.RunCommand(new CmdGetBatteryLevel());

                // A wrong result type or a missing result throws and ends as −1.
                BatteryLevelEventArgs commandEvent =
                    (BatteryLevelEventArgs)_readerManager.LastCommandEvent;
                return commandEvent.BetteryLevel;
            }
            catch
            {
                // −1 covers both a missing reader and a command with no usable result.
                return -1;
            }
        }

        /// <summary>
        /// ブザ音設定を取得する
        /// </summary>
        /// <returns>ブザ音設定</returns>
        public enBuzzerVolume GetBuzzerVolume()
        {
            // The no-port overload queries the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetBuzzerVolume(_readerManager);
        }

        /// <summary>
        /// ブザ音設定を取得する
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>ブザ音設定</returns>
        public enBuzzerVolume GetBuzzerVolume(string portNo)
        {
            // An unknown port gives null and therefore Unknown.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetBuzzerVolume(_readerManager);
        }

        /// <summary>
        /// ブザ音設定を取得する
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>ブザ音設定</returns>
        private enBuzzerVolume GetBuzzerVolume(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught, so the result is Unknown.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // Sent after the stop; the stored result supplies the volume.
                _readerManager.RunCommand(new CmdGetBuzzer());

                // A wrong or missing result throws and ends as Unknown.
                BuzzerVolumeEventArgs commandEvent
                    = (BuzzerVolumeEventArgs)_readerManager.LastCommandEvent;

                return commandEvent.BuzzerVolume;
            }
            catch
            {
                // Unknown is also the value SetBuzzerVolume rejects, so it cannot be written
                // straight back.
                return enBuzzerVolume.Unknown;
            }
        }

        /// <summary>
        /// 電源OFFディレイメント設定を取得する
        /// </summary>
        /// <returns>ディレイメント設定</returns>
        public int GetPowerOffDelay()
        {
            // The no-port overload queries the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetPowerOffDelay(_readerManager);
        }

        /// <summary>
        /// 電源OFFディレイメント設定を取得する
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>ディレイメント設定</returns>
        public int GetPowerOffDelay(string portNo)
        {
            // An unknown port gives null and therefore −1.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetPowerOffDelay(_readerManager);
        }

        /// <summary>
        /// 電源OFFディレイメント設定を取得する
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>ディレイメント設定</returns>
        private int GetPowerOffDelay(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught as −1.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // Sent after the stop; the stored result supplies the wait in seconds.
                _readerManager.RunCommand(new CmdGetPowDelay());

                // A wrong or missing result throws and ends as −1.
                GetPowDelayEventArgs commandEvent
                    = (GetPowDelayEventArgs)_readerManager.LastCommandEvent;

                return commandEvent.WaitSec;
            }
            catch
            {
                // −1 cannot be a real setting, since SetPowerOffDelay takes an unsigned value.
                return -1;
            }
        }

        /// <summary>
        /// リーダが使用する周波数帯を取得する
        /// </summary>
        /// <returns>使用する周波数帯を表すChannel型</returns>
        public enChannel GetRadioChannel()
        {
            // The no-port overload queries the reader with the latest ConnectedTime.
            ReaderManager _readerManager = GetLastConnectedPort();

            return GetRadioChannel(_readerManager);
        }

        /// <summary>
        /// リーダが使用する周波数帯を取得する
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>使用する周波数帯を表すChannel型</returns>
        public enChannel GetRadioChannel(string portNo)
        {
            // An unknown port gives null and therefore None.
            ReaderManager _readerManager = GetReaderManager(portNo);

            return GetRadioChannel(_readerManager);
        }

        /// <summary>
        /// リーダが使用する周波数帯を取得する
        /// </summary>
        /// <param name="_readerManager">リーダ管理用オブジェクト</param>
        /// <returns>使用する周波数帯を表すChannel型</returns>
        private enChannel GetRadioChannel(ReaderManager _readerManager)
        {
            try
            {
                // A missing reader is thrown and caught, so the result is None.
                if (_readerManager == null)
                    throw new NullReferenceException(Resources.IDS_ERR_READER_NULL);

                //リーダを止めるコマンド初期化後実行
                //リーダを止めるコマンド初期化
                CmdStop cmdStop = new CmdStop();
                //リーダを止めるコマンド実行
                _readerManager.RunCommand(cmdStop);

                // Sent after the stop; the stored result supplies the channel flags.
                _readerManager.RunCommand(new CmdGetChannel());

                // A wrong or missing result throws and ends as None.
                ChannelStateEventArgs commandEvent
                    = (ChannelStateEventArgs)_readerManager.LastCommandEvent;

                return commandEvent.Channels;
            }
            catch
            {
                // None is also what SetRadioChannel refuses, so a failed read cannot be written
                // back as a setting.
                return enChannel.None;
            }
        }

        #endregion


        /// <summary>
        /// ポート番号からリーダ管理用オブジェクトを検索して返す
        /// </summary>
        /// <param name="portNo">ポート番号</param>
        /// <returns>ポート番号に対応するリーダ管理用オブジェクトを返す。
        /// 見つからなければnullを返す。</returns>
        private ReaderManager GetReaderManager(string portNo)
        {
            // A linear search with ordinal, case-sensitive comparison: "COM3" does not match
            // "com3".
            foreach (ReaderManager _readerManager in _readers)
            {
                if (_readerManager.PortNo == portNo)
                    return _readerManager;
            }

            // Null is what callers treat as "no reader": false, −1, an empty string or Unknown,
            // depending on the method.
            return null;
        }

        /// <summary>
        /// 資源リストで一番最後に接続したリーダ管理用オブジェクトを取得 
        /// </summary>
        /// <returns>資源リストで一番最後に接続したリーダ管理用オブジェクトを取得</returns>
        private ReaderManager GetLastConnectedPort()
        {
            // With no readers every no-port overload receives null.
            if (_readers.Count == 0)
                return null;

            // Starts from MinValue so that the first reader always qualifies.
            ReaderManager lastConnectReader = null;
            DateTime lastConnectTime = DateTime.MinValue;
            foreach (ReaderManager reader in _readers)
            {
                // Using >= means that, on equal timestamps, the later list entry wins.
                if (reader.ConnectedTime >= lastConnectTime)
                {
                    lastConnectReader = reader;
                    lastConnectTime = reader.ConnectedTime;
                }
            }

            // Picked by connection time rather than list position, though the two normally agree
            // because readers are appended as they connect.
            return lastConnectReader;
        }

        /// <summary>
        /// 文字列を16進数のバイト配列に変換する
        /// </summary>
        /// <param name="str">変換する文字列</param>
        /// <returns>変換したバイト配列</returns>
        private byte[] ToBytesFromHexStr(string str)
        {
            // Two characters per byte; an odd trailing character would be ignored, but WriteTag
            // rejects odd lengths beforehand.
            int len = str.Length / 2;
            byte[] buffer = new byte[len];
            int count = 0;
            for (int i = 0; i < len; i++)
            {
                // Base-16 parsing: "0A1F" gives 0x0A then 0x1F. A non-hex pair throws
                // FormatException, which WriteTag maps to its format error.
                buffer[i] = Convert.ToByte(str.Substring(count, 2), 16);
                count = count + 2;
            }
            // The result has exactly half as many bytes as the text has characters.
            return buffer;
        }

        #region ε接続ポートリストプロパティ
        /// <summary>ReaderManager内で管理されているポート番号リスト</summary>
        public List<string> ConnectedPorts
        {
            // Builds a new list on each read, so changing the returned list does not affect the
            // managed readers.
            get {
                List<string> ports = new List<string>();
                foreach (ReaderManager _readerManager in _readers)
                {
                    // Ports appear in connection order; a manager's PortName would throw after
                    // Close, but closed managers are removed from the list.
                    ports.Add(_readerManager.PortNo);
                }
                return ports;
            }
        }

        /// <summary>同一Tag情報が複数回でた場合は通知イベント起動をしない場合 True</summary>
        public bool IsNoRepeat
        {
            // Read without a lock; the flag is checked on each incoming result.
            get { return _isNoRepeat; }
            // Turning this off does not clear _accessEPCList, so turning it back on filters
            // against the EPCs seen earlier unless ClearAccessEPCList is called.
            set { _isNoRepeat = value; }
        }
        #endregion
    }
}
