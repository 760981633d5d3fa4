using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using NORTEZA.Progress;
using System.Windows.Forms;
using System.Threading;
using System.Reflection;
using System.IO;
using System.Net.Sockets;
using System.Net;
using System.Media;
using System.Drawing;

namespace SynoLin
{
    #region SynoLinクラス　記述
    [Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)]
    [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    public sealed partial class ThisWorkbook : Microsoft.Office.Tools.Excel.WorkbookBase
    {
        private const int CONNECT_COUNT = 60;

        private string[] CONNECT_NAME = new string[]
		{
			"Alien ALR-F800",	//	0
			"Dorlatix TIR-2450H",	//	1
			"Panasonic",	//	2
			"Atid AT880",	//	3
			"DOTR",	//	4
			"DIGITECH",		//	5
			"KDC200",		//	6
			"NEC MultiReader",		//	7
			"ACR122",		//	8　FeliCa-ACR122
			"RL700S",		//	9　FeliCa-RL700S
			"Pasori",		//	10　FeliCa-Pasori
			"DAG System",		//	11　FeliCa-DAG
			"ASI4300",		//	12　FeliCa-ASI4300
			"REVOLUTION",	//	13　FeliCa-REVOLUTION
			"Magellan",	//	14　FeliCa-Magellan
			"Security Locker",	//	15　FeliCa-SecurityLocker
			"IU9061",		//	16　RFID-IU9061
			"BHT-1281",		//	17　RFID-BHT-1281
			"XIT-250",		//	18　RFID-XIT-250
			"Morphic",		//	19　RFID-Morphic
			"ICT-3153",		//	20　RFID-ICT-3153
			"DT-X8",		//	21　RFID-DT-X8
			"HF-PB",		//	22　RFID-HF-PB
			"BALTECH",		//	23
			"AT-A100",		//	24
			"Murata(UHF)",	//	25
			"Blaster",		//	26
            "AT388",		//	27
            "STIX",	        //	28
            "UR30",	        //	29
            "ATD100",       //  30
            "MASPRO",        //  31
            "Android",      //  32
            "ATS100",   //  33
            "DENSO SP1",    //  34
            "RFD2000",   //  35
            "RFD8500",   //  36
            "α811",     //  37
            "NR800",     //  38
            "RFR900",     //  39
            "PSRWU-9000",     //  40
            "MC3330R",     //  41
            "KDC470",     //  42
            "α312", //  43
            "UTR-SUN",     //  44
            "UTR-SHR",     //  45
            "TR3",     //  46
            "RP901",     //  47
            "V780"     //  48
		};
        internal Microsoft.Office.Core.CommandBarButton[] connectButtonOn = new Microsoft.Office.Core.CommandBarButton[CONNECT_COUNT];
        internal Microsoft.Office.Core.CommandBarButton[] connectButtonOff = new Microsoft.Office.Core.CommandBarButton[CONNECT_COUNT];
        private static ZENNOLIOClientUtil _clientUtil = new ZENNOLIOClientUtil("ClientSetting");
        private bool _nowSetting = false;

        internal Microsoft.Office.Tools.ActionsPane ActionsPane;
        internal Microsoft.Office.Interop.Excel.Application ThisApplication;

        private class AxHost2 : System.Windows.Forms.AxHost
        {
            public AxHost2() : base(null) { }
            public static stdole.IPictureDisp GetIPictureDispFromPicture(Image image)
            {
                return (stdole.IPictureDisp)AxHost.GetIPictureDispFromPicture(image);
            }
        }
        #region 起動停止
        private void startButton_Click(Microsoft.Office.Core.CommandBarButton Ctrl, ref bool CancelDefault)
        {
            if (startButton.Caption.Equals(Properties.Resources.startButtonCaption))
            {
                StartGateReaders();
                startButton.Caption = Properties.Resources.startButtonCaptionStop;
            }
            else
            {
                StopGateReaders();

                startButton.Caption = Properties.Resources.startButtonCaption;
            }
        }
        #endregion
        #region コマンドボタンクリック
        private void commandButton_Click(Microsoft.Office.Core.CommandBarButton Ctrl, ref bool CancelDefault)
        {
            object missing = Type.Missing;
            if (Ctrl.Caption.Equals(commandButton1.Caption)
                && _clientUtil.GetStrValue("Command1Macro", Properties.Settings.Default.Command1Macro).Length > 0)
            {
                this.Application.Run(_clientUtil.GetStrValue("Command1Macro", Properties.Settings.Default.Command1Macro),
                    missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
            }
            else if (Ctrl.Caption.Equals(commandButton2.Caption)
                && _clientUtil.GetStrValue("Command2Macro", Properties.Settings.Default.Command2Macro).Length > 0)
            {
                this.Application.Run(_clientUtil.GetStrValue("Command2Macro", Properties.Settings.Default.Command2Macro),
                    missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
            }
            else if (Ctrl.Caption.Equals(commandButton3.Caption)
                && _clientUtil.GetStrValue("Command3Macro", Properties.Settings.Default.Command3Macro).Length > 0)
            {
                this.Application.Run(_clientUtil.GetStrValue("Command3Macro", Properties.Settings.Default.Command3Macro),
                    missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
            }
            else if (Ctrl.Caption.Equals(commandButton4.Caption)
                && _clientUtil.GetStrValue("Command4Macro", Properties.Settings.Default.Command4Macro).Length > 0)
            {
                this.Application.Run(_clientUtil.GetStrValue("Command4Macro", Properties.Settings.Default.Command4Macro),
                    missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
            }
            else if (Ctrl.Caption.Equals(commandButton5.Caption)
                && _clientUtil.GetStrValue("Command5Macro", Properties.Settings.Default.Command5Macro).Length > 0)
            {
                this.Application.Run(_clientUtil.GetStrValue("Command5Macro", Properties.Settings.Default.Command5Macro),
                    missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing);
            }
        }
        #endregion
        #region 同期ボタンクリック
        private void syncButton_Click(Microsoft.Office.Core.CommandBarButton ctrl, ref bool cancel)
        {
            if (combo1.ListIndex != 3)
            {
                //「セルを探す」以外のタイミングで同期しようとしてる
                MessageBox.Show("同期は「セルを探す」モードで実施してください。", "同期",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            if (RAPI.ActiveSyncCheck() != RAPI.RAPIW_GENERAL_OK)
            {
                //PDA側の同期サービスが動いていない = ハンディが接続されていない
                MessageBox.Show("ハンディが接続されていません。", "同期",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }

            //テンプレートで拡張してるかもしれないのでそっちを呼び出す
            ProgressWindow p;
            try
            {
                object missing = Type.Missing;
                if (!(bool)this.Application.Run(
                    "MakeDownloadFile", _clientUtil.GetAppDataFolderPath(), missing, missing, missing, missing,
                    missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing,
                    missing, missing, missing, missing, missing, missing, missing, missing, missing, missing)
                    )
                {
                    //ファイル作成が失敗したので、同期は行わない
                    return;
                }
            } catch { }

            p = new ProgressWindow();
            p.Text = "ハンディ同期";
            ThreadPool.QueueUserWorkItem(HandySyncWork, p);
            p.ShowDialog();
        }
        #endregion
        #region 新規　マスターの同期
        private void HandySyncWork(object progress)
        {
            IProgressCallback p = progress as IProgressCallback;
            try
            {
                int ret = 0;
                p.Begin(0, 100);
                p.SetText("ハンディ同期処理中．．．");
                string[] fs;
                //作業フォルダを取得（同期コプー先の親）
                string outputDir = _clientUtil.GetAppDataFolderPath();
                p.StepTo(10);
                if (p.IsAborting) { ret = -1; }
                if (ret == 0)
                {
                    int count = 0;
                    //親フォルダにある全てのファイルを
                    fs = Directory.GetFiles(outputDir, "*", SearchOption.TopDirectoryOnly);
                    foreach (string fname in fs)
                    {
                        //ハンディの My Documents にコピー
                        int r = RAPI.FileCopy_PcToPda(fname, Path.Combine(@"\My Documents", Path.GetFileName(fname)));
                        if (r != RAPI.RAPIW_GENERAL_OK && r != RAPI.RAPIW_FILE_ILLEGAL_SIZE/*空のファイル（サイズ 0）*/) { 
                            ret = 9; 
                        }
                        count++;
                        p.StepTo(10 + (30 * count / fs.Length));
                        if (p.IsAborting) { ret = -1;  break; }
                    }
                }
                if (ret == 0)
                {
                    //専用フォルダにダミーファイルを作成して、
                    new StreamWriter(Path.Combine(outputDir, "LoadMasterFlag.dat"), false).Close();
                    int r = RAPI.FileCopy_PcToPda(Path.Combine(outputDir, "LoadMasterFlag.dat"), Path.Combine(@"\My Documents", "LoadMasterFlag.dat"));
                    if (r != RAPI.RAPIW_GENERAL_OK && r != RAPI.RAPIW_FILE_ILLEGAL_SIZE) { ret = 9; }
                    p.StepTo(45);
                    if (p.IsAborting) { ret = -1; }
                }
                if (ret == 0)
                {
                    //マスター再読込フラグをハンディに転送すると、実機側でハンディ機器の再読込が実行されて、
                    //VB処理で定義されているマスターの再読込が実行され、
                    //取り込み後に「manicaet.dat」を作成、出力する
                    //これをドライブの親フォルダにコピー
                    int r = RAPI.FileCopy_PdaToPc(Path.Combine(@"\My Documents", "manicaet.dat"), Path.Combine(outputDir, "manicaet.dat"));
                    if (r != RAPI.RAPIW_GENERAL_OK && r != RAPI.RAPIW_FILE_CANNOT_OPEN)
                    {
                        ret = 9;
                    }
                    p.StepTo(50);
                    if (p.IsAborting) { ret = -1; }
                }
                //作成された”manicaet.dat”というファイルは「キー情報」なので、
                //CF上から”manicaet.dat”を削除して、
                if (ret == 0)
                {
                    if (File.Exists(Path.Combine(outputDir, "manicaet.dat")))
                    {
                        //行ごとに読み込んでイベントに登録する
                        StreamReader sr = new StreamReader(Path.Combine(outputDir, "manicaet.dat"), Encoding.GetEncoding("shift-jis"));
                        while (sr.Peek() > -1)
                        {
                            _eventMan.PutEventFindTag(new object(), new FenbeLor.DorlatixHandyEventArgs(sr.ReadLine()));
                        }
                        sr.Close();
                        //削除
                        RAPI.FileErase_PdaFile(Path.Combine(@"\My Documents", "manicaet.dat"), Path.Combine(outputDir, "manicaet.dat"));
                    }
                    p.StepTo(90);
                }
                //削除します、、、 これやらないと次の「横のボタン」処理の指定されたフォルダ内のファイルをZipに固めるジッコウがしっぱいするから！！！
                fs = Directory.GetFiles(outputDir, "*", SearchOption.TopDirectoryOnly);
                foreach (string fname in fs)
                {
                    File.Delete(fname);
                }
                if (ret == 9)
                {
                    //エラーポップアップ
                    MessageBox.Show(
                        "同期中にエラーが発生しました。",
                        "同期エラー", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                return;
            }
            catch (ThreadAbortException)
            {
                return;
            }
            catch (ThreadInterruptedException)
            {
                return;
            }
            catch
            {
                ///エラーポップアップ
                MessageBox.Show(
                    "同期中にエラーが発生しました。",
                    "同期エラー", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                if (p != null) { p.End(); }
            }
        }
        #endregion
#region セットアップ　メニュークリック
        private void ButtonClick(Microsoft.Office.Core.CommandBarButton ctrl, ref bool cancel)
        {
            _nowSetting = true;
            List<string> procNames = new List<string>();
            try
            {
                //「マクロ呼び出し」のドロップダウンリストの項目名を集めている
                foreach (Microsoft.Vbe.Interop.VBProject project in this.Application.VBE.VBProjects)
                {
                    foreach (Microsoft.Vbe.Interop.VBComponent component in project.VBComponents)
                    {
                        if (component.Type == Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule)
                        {
                            int i = component.CodeModule.CountOfDeclarationLines + 1;
                            while (i < component.CodeModule.CountOfLines)
                            {
                                Microsoft.Vbe.Interop.vbext_ProcKind procKind;
                                string procName = component.CodeModule.get_ProcOfLine(i, out procKind);
                                i += component.CodeModule.get_ProcCountLines(procName, procKind);
                                procNames.Add(procName);
                            }
                        }
                    }
                }
            } catch (Exception e)
            {
                //trustAccessVBOMを入れてない場合はここに突入する
                MessageBox.Show(Properties.Resources.SettingForm1 + ":" + e.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }

            //設定フォームのダイアログを表示
            SettingForm sf = null;
            try
            {
                sf = new SettingForm(procNames, this.Application.Version, _clientUtil);
                sf.ShowDialog();
            }
            catch (Exception ex)
            {
                MessageBox.Show(Properties.Resources.SettingForm1 + ":" + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            // コネクト種別を判定してコネクト種別に合わせた表示や使用可能項目を制御します。
            if (sf.ChangeConnectSetting)
            {
                _eventMan.Clear();
                _eventMan.Stop();

                // 接続の解除
                if (sf.PrevUseACS)
                {
                    _acr122.Stop();
                }
                if (sf.PrevUseTOKIN)
                {
                    _tokin.Stop();
                }
                if (sf.PrevUseFeliCa)
                {
                    _felica.Stop();
                }
                if (sf.PrevUseAT870)
                {
                    _at870.Stop();
                }
                if (sf.PrevUseMorphic)
                {
                    _morphic.Stop();
                }
                if (sf.PrevUseDENSO)
                {
                    _denso.Stop();
                }
                if (sf.PrevUseKDC200)
                {
                    _kdc200.Stop();
                }
                if (sf.PrevUseMRFID)
                {
                    _mrfid.Stop();
                }
                if (sf.PrevUseASI4300)
                {
                    _asi4300.Stop();
                }
                if (sf.PrevUseImpinj)
                {
                    _impinj.Stop();
                }
                if (sf.PrevUseAlien)
                {
                    _alien.Stop();
                }
                if (sf.PrevUseBALTECH)
                {
                    _baltech.Stop();
                }
                if (sf.PrevUseMurataUHF)
                {
                    _murata_uhf.Stop();
                }
                if (sf.PrevUseBlaster)
                {
                    _blaster.Stop();
                }
                if (sf.PrevUseAT388)
                {
                    _at388.Stop();
                }
                if (sf.PrevUseATD100)
                {
                    _atd100.Stop();
                }
                if (sf.PrevUseStix)
                {
                    _stix.Stop();
                }
                if (sf.PrevUseUR30)
                {
                    _ur30.Stop();
                }
                if (sf.PrevMASPRO)
                {
                    _maspro.Stop();
                }
                if (sf.PrevUseAndroid)
                {
                    _android.Stop();
                }
                if (sf.PrevUseNR800)
                {
                    _nr800.Stop();
                }
                if (sf.PrevUseATM2000)
                {
                    _atm2000.Stop();
                }
                if (sf.PrevUseA312)
                {
                    _a312.Stop();
                }
                if (sf.PrevUseUTRSUN)
                {
                    _utrsun.Stop();
                }
                if (sf.PrevUseUTRSHR)
                {
                    _utrshr.Stop();
                }
                if (sf.PrevUseTR3)
                {
                    _tr3.Stop();
                }
                if (sf.PrevUseMR11)
                {
                    _mr11.Stop();
                }
                if (sf.PrevUseV780)
                {
                    _v780.Stop();
                }
                // 区分別接続ボタンの表示を更新します
                setConnectIcon();
                _eventMan.Clear();
                _eventMan.Start();
                startButton.Caption = global::SynoLin.Properties.Resources.startButtonCaption;
                StartReaders();
            }

            //メインシート上の各ボタン名・visibleを更新
            commandButton1.Caption = _clientUtil.GetStrValue("Command1Name", Properties.Settings.Default.Command1Name);
            commandButton1.Visible = _clientUtil.GetBoolValue("Command1", Properties.Settings.Default.Command1);
            commandButton2.Caption = _clientUtil.GetStrValue("Command2Name", Properties.Settings.Default.Command2Name);
            commandButton2.Visible = _clientUtil.GetBoolValue("Command2", Properties.Settings.Default.Command2);
            commandButton3.Caption = _clientUtil.GetStrValue("Command3Name", Properties.Settings.Default.Command3Name);
            commandButton3.Visible = _clientUtil.GetBoolValue("Command3", Properties.Settings.Default.Command3);
            commandButton4.Caption = _clientUtil.GetStrValue("Command4Name", Properties.Settings.Default.Command4Name);
            commandButton4.Visible = _clientUtil.GetBoolValue("Command4", Properties.Settings.Default.Command4);
            commandButton5.Caption = _clientUtil.GetStrValue("Command5Name", Properties.Settings.Default.Command5Name);
            commandButton5.Visible = _clientUtil.GetBoolValue("Command5", Properties.Settings.Default.Command5);

            printButton.Visible = existPrinter();
            startButton.Visible = existGateReader();

            _soundOff = _clientUtil.GetBoolValue("SoundOff", Properties.Settings.Default.SoundOff);

            _nowSetting = false;
        }
#endregion
        #region wifi時のブロードキャスト
        private void broadcastThread()
        {
            UdpClient rcvUdpClient = null;
            byte[] queryData = System.Text.Encoding.UTF8.GetBytes("ZENNOLIO");
            
            while (!_broadcastThreadClose)
            {
                Thread.Sleep(5000);
                bool check = false;
                foreach (HandyClass item in _wifiHandyList)
                {
                    if (item != null && item.IsWifi && item.IsStart && !item.IsConnected)
                    {
                        if (item.WifiIPAddress == null || item.WifiIPAddress.Trim().Length == 0)
                        {
                            check = true;
                        }
                        else
                        {
                            //ユニキャストで通知する
                            item.BroadcastReply(item.WifiIPAddress.Trim());
                        }
                    }
                }
                if (check)
                {
                    // 初回はこのタイミングで作る
                    if (rcvUdpClient == null)
                    {
                        rcvUdpClient = new UdpClient(new IPEndPoint(IPAddress.Any, UDP_LISTEN_PORT));
                        rcvUdpClient.BeginReceive(new AsyncCallback(ReceiveCallback), rcvUdpClient);
                    }

                    // 送信用ポートはあえて毎回作る
                    UdpClient sendUdpClient = new UdpClient(UDP_BROADCAST_PORT) { EnableBroadcast = true };
                    // 送信用ポートにブロードキャストを受けるポートを連結させる
                    // ※ 送信先、受信先のポートは一緒でもOK
                    sendUdpClient.Connect(new IPEndPoint(IPAddress.Broadcast, UDP_BROADCAST_PORT));
                    // 送信（問い合わせ）電文を送る
                    sendUdpClient.Send(queryData, queryData.Length);
                    // 送信用ポートを閉じる（毎回送信用ポートを生成して、ここで破棄しないと、受信したらエラーで落ちてしまうため）
                    sendUdpClient.Close();
                }
                else
                {
                    // listen中なら破棄する
                    if (rcvUdpClient != null) 
                    { 
                        rcvUdpClient.Close();
                        rcvUdpClient = null;
                    }
                }
            }
            if (rcvUdpClient != null)
            {
                rcvUdpClient.Close();
                rcvUdpClient = null;
            }
        }

        /// <summary>
        /// 受信時コールバック関数
        /// </summary>
        /// <param name="ar"></param>
        private void ReceiveCallback(IAsyncResult ar)
        {
            UdpClient listener = (UdpClient)ar.AsyncState;
            IPEndPoint targetEP = null;
            byte[] rcvBytes;
            try
            {
                rcvBytes = listener.EndReceive(ar, ref targetEP);
            }
            catch (SocketException)
            {
                rcvBytes = null;
            }
            catch (ObjectDisposedException)
            {
                return;
            }
            if (rcvBytes != null)
            {
                string rcvText = System.Text.Encoding.UTF8.GetString(rcvBytes);
                foreach (HandyClass item in _wifiHandyList)
                {
                    if (item != null && item.DeviceName.Equals(rcvText) && item.IsStart && !item.IsConnected)
                    {
                        // 対象端末にのみユニキャストで通知する
                        item.BroadcastReply(targetEP.Address.ToString());
                    }
                }

            }
            // 再びreceive待ち
            listener.BeginReceive(new AsyncCallback(ReceiveCallback), listener);
        }
        #endregion
        
        #region 効果音
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        public ThisWorkbook(Microsoft.Office.Tools.Excel.Factory factory, System.IServiceProvider serviceProvider)
            : base(factory, serviceProvider, "ThisWorkbook", "ThisWorkbook")
        {
            Globals.Factory = factory;
        }
        private class SoundChannel
        {
            Queue<int> requestQueue;
            object lockObject;
            AutoResetEvent autoEvent;
            public SoundChannel()
            {
                requestQueue = new Queue<int>();
                lockObject = new object();
                autoEvent = new AutoResetEvent(false);
            }
            public void clearRequest()
            {
                System.Threading.Monitor.Enter(lockObject);
                try
                {
                    requestQueue.Clear();
                }
                catch
                {}
                finally
                {
                    System.Threading.Monitor.Exit(lockObject);
                }
            }
            public void putRequest(int request)
            {
                System.Threading.Monitor.Enter(lockObject);
                try
                {
                    requestQueue.Enqueue(request);
                }
                catch
                {}
                finally
                {
                    System.Threading.Monitor.Exit(lockObject);
                }
                autoEvent.Set();
            }
            public int takeRequest()
            {
                if (requestQueue.Count <= 0) { autoEvent.WaitOne(); }
                System.Threading.Monitor.Enter(lockObject);
                int ret = -1;
                try
                {
                    ret = requestQueue.Dequeue();
                }
                catch
                {
                    //必要なら数値を返して抜ける
                }
                finally
                {
                    System.Threading.Monitor.Exit(lockObject);
                }
                return ret;
            }
        }
        private void SoundThread()
        {
            Assembly myAssembly = Assembly.GetExecutingAssembly();
            SoundPlayer player1 = new SoundPlayer(myAssembly.GetManifestResourceStream(@"SynoLin.Sound.ジョン(2).wav"));
            SoundPlayer player2 = new SoundPlayer(myAssembly.GetManifestResourceStream(@"SynoLin.Sound.ピポーン.wav"));

            while (!_soundThreadClose)
            {
                int i = _soundChannel.takeRequest();
                if (_soundOff) { continue; }
                if (i == 1)
                {
                    player1.PlaySync();
                }else if(i == 2)
                {
                    player2.PlaySync();
                }
            }
        }

        private void PlaySound(int number)
        {
            _soundChannel.putRequest(number);
        }
        private void StopSound()
        {
            _soundChannel.clearRequest();
        }

        #endregion

        #region VSTO 生成コード
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        protected override void Initialize()
        {
            base.Initialize();
            this.ThisApplication = this.GetHostItem<Microsoft.Office.Interop.Excel.Application>(typeof(Microsoft.Office.Interop.Excel.Application), "Application");
            Globals.ThisWorkbook = this;
            System.Windows.Forms.Application.EnableVisualStyles();
            this.InitializeCachedData();
            this.InitializeControls();
            this.InitializeComponents();
            this.InitializeData();
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        protected override void FinishInitialization()
        {
            this.InternalStartup();
            this.OnStartup();
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        protected override void InitializeDataBindings()
        {
            this.BeginInitialization();
            this.BindToData();
            this.EndInitialization();
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void InitializeCachedData()
        {
            if (this.DataHost == null)
            {
                return;
            }
            if (this.DataHost.IsCacheInitialized)
            {
                this.DataHost.FillCachedData(this);
            }
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void InitializeData()
        {
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void BindToData()
        {
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        private void StartCaching(string MemberName)
        {
            this.DataHost.StartCaching(this, MemberName);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        private void StopCaching(string MemberName)
        {
            this.DataHost.StopCaching(this, MemberName);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        private bool IsCached(string MemberName)
        {
            return this.DataHost.IsCached(this, MemberName);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void BeginInitialization()
        {
            this.BeginInit();
            this.ActionsPane.BeginInit();
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void EndInitialization()
        {
            this.ActionsPane.EndInit();
            this.EndInit();
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void InitializeControls()
        {
            this.ActionsPane = Globals.Factory.CreateActionsPane(null, null, "ActionsPane", "ActionsPane", this);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        private void InitializeComponents()
        {
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        private bool NeedsFill(string MemberName)
        {
            return this.DataHost.NeedsFill(this, MemberName);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        protected override void OnShutdown()
        {
            this.ActionsPane.Dispose();
            base.OnShutdown();
        }
        #endregion

    }
    #endregion
    #region ThisRibbonCollectionクラス
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    internal sealed class ThisRibbonCollection : Microsoft.Office.Tools.Ribbon.RibbonCollectionBase
    {
        internal ThisRibbonCollection(Microsoft.Office.Tools.Ribbon.RibbonFactory factory)
            : base(factory)
        {
        }
    }
    #endregion
}
