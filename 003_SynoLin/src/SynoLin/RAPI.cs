/*
 * Wraps the Windows CE remote API (rapi.dll) so the desktop can check whether a device answers,
 * read a one-byte state file on it, copy files in both directions, read a file's size, delete a
 * file after comparing sizes, and move every file matching a pattern to a PC folder. Each device
 * operation opens its own RAPI session with CeRapiInitEx, waits up to 5 s for the init event, does
 * its work, and on the paths it checks closes its file handle and calls CeRapiUninit before
 * returning, so no session is shared between calls. Results come back as RAPIW_* int codes, which
 * RapiCustomErrMsg turns into messages, except MoveFiles, which returns the names it moved. A
 * background thread started by Start polls ActiveSyncCheck and raises Connected or Disconnected
 * only when the state flips, using the static fields of the monitor region.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    ///UHF端末データをActivesyncの仕組みを使ってやり取りするラッパークラスです。
    ///ActivesyncのAPIの呼び出しを行うと、タイムアウトまでにWindowsMobile接続チェックで成功したことを確認してからAPI呼び出しに移行する仕様です。
    /// </summary>
    public class RAPI
    {
        #region enumerations
        /// <summary>
        /// Status codes returned by CeRapiInitEx and CeRapiUninit; the only value the code compares
        /// against is S_OK, in CeRapiInitAndWait.
        /// </summary>
        internal enum HRESULT : uint
        {
            S_OK = 0x00000000,
            E_UNEXPECTED = 0x8000FFFF,
            E_NOTIMPL = 0x80004001,
            E_OUTOFMEMORY = 0x8007000E,
            E_INVALIDARG = 0x80070057,
            E_NOINTERFACE = 0x80004002,
            E_POINTER = 0x80004003,
            E_HANDLE = 0x80070006,
            E_ABORT = 0x80004004,
            E_FAIL = 0x80004005,
            E_ACCESSDENIED = 0x80070005
        }

        /// <summary>
        /// Passed as the dwCreationDisposition argument of CeCreateFile; reads here use
        /// OPEN_EXISTING, so a missing file fails with -1 instead of being created, and the upload
        /// uses CREATE_ALWAYS.
        /// </summary>
        internal enum CreationDisposition : uint
        {
            /// <summary>新規作成、既に存在しているとエラー</summary>
            CREATE_NEW = 1,
            /// <summary>新規作成、既に存在しているとオーバーライド</summary>
            CREATE_ALWAYS = 2,
            /// <summary>（存在していない場合はエラー）</summary>
            OPEN_EXISTING = 3,
            /// <summary>（ＯＰＥＮ☆　ＡＬＷＡＹＳ☆　"fopen"ライク）（存在していない場合は新規作成）</summary>
            OPEN_ALWAYS = 4,
            /// <summary>（サイズを０にしてＯＰＥＮ）</summary>
            TRUNCATE_EXISTING = 5
        }

        /// <summary>
        /// The file or device can be one or more of the following.
        /// You need one of GENERIC_READ or GENERIC_WRITE on the desired access.
        /// </summary>
        internal enum DesiredAccess : uint
        {
            /// <summary>
            /// GENERIC_READ sets the top bit (0x80000000), which is above int.MaxValue, so
            /// CeCreateFile takes dwDesiredAccess as uint while the other flag arguments are int.
            /// </summary>
            GENERIC_READ = 0x80000000,
            GENERIC_WRITE = 0x40000000,
            GENERIC_EXECUTE = 0x20000000
        }

        /// <summary>
        /// Bit flags that can be OR-ed together; each call here passes a single flag matching its
        /// access, read sharing for reads and write sharing for the upload.
        /// </summary>
        internal enum ShareMode : uint
        {
            /// <summary>共有読み込みを許可</summary>
            FILE_SHARE_READ = 0x00000001,
            /// <summary>共有書き込みを許可</summary>
            FILE_SHARE_WRITE = 0x00000002,
            /// <summary>共有削除を許可</summary>
            FILE_SHARE_DELETE = 0x00000004
        }

        /// <summary>
        /// Attribute bits for CeCreateFile; every call here passes FILE_ATTRIBUTE_NORMAL.
        /// </summary>
        internal enum FlagsAndAttributes : uint
        {
            /// <summary>アーカイブ属性</summary>
            FILE_ATTRIBUTE_ARCHIVE = 0x00000020,
            /// <summary>暗号化</summary>
            FILE_ATTRIBUTE_ENCRYPTED = 0x00004000,
            /// <summary>隠し属性</summary>
            FILE_ATTRIBUTE_HIDDEN = 0x00000002,
            /// <summary>通常（その他の属性が一切セットされていない）属性</summary>
            FILE_ATTRIBUTE_NORMAL = 0x00000080,
            /// <summary>ファイルの内容はインデックス作成の対象外です</summary>
            FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = 0x00002000,
            /// <summary>オフラインを示します</summary>
            FILE_ATTRIBUTE_OFFLINE = 0x00001000,
            /// <summary>読み取り専用属性</summary>
            FILE_ATTRIBUTE_READONLY = 0x00000001,
            /// <summary>システムファイル属性</summary>
            FILE_ATTRIBUTE_SYSTEM = 0x00000004,
            /// <summary> 一時的な属性であることを示します</summary>
            FILE_ATTRIBUTE_TEMPORARY = 0x00000100
        }
        #endregion

        #region constants
        /// <summary>
        /// Value WaitForSingleObjectEx returns when the RAPI init event is signalled; it is the
        /// only wait result treated as a working connection.
        /// </summary>
        private const Int32 WAIT_OBJECT_0 = 0;
        private const Int32 WAIT_ABANDONED = 128;
        private const Int32 WAIT_IO_COMPLETION = 192;
        /// <summary>
        /// What the 5000 ms wait returns when the device never signals; like every result other
        /// than WAIT_OBJECT_0 it is read as no connection.
        /// </summary>
        private const Int32 WAIT_TIMEOUT = 258;
        #endregion

        #region WinDef

        /// <summary>
        /// Passed by reference to CeRapiInitEx: cbsize must hold the struct's own size (three ints,
        /// 12 bytes) before the call, and the call fills the other two fields.
        /// </summary>
        internal struct RAPIINIT
        {
            public int cbsize;
            /// <summary>
            /// Receives the event handle that is signalled when the asynchronous init finishes; it
            /// is cast to IntPtr for WaitForSingleObjectEx.
            /// </summary>
            public int heRapiInit;
            /// <summary>
            /// Receives the result code of the init once the event is signalled.
            /// </summary>
            public int hrRapiInit;
        }

        /// <summary>
        /// Possible ACLineStatus values in SYSTEM_POWER_STATUS_EX.
        /// </summary>
        private const byte AC_LINE_OFFLINE = 0x00;
        private const byte AC_LINE_ONLINE = 0x01;
        private const byte AC_LINE_BACKUP_POWER = 0x02;
        private const byte AC_LINE_UNKNOWN = 0xFF;

        /// <summary>
        /// Bits of BatteryFlag; ActiveSyncCheck only tests the flag against zero, so any of these,
        /// including 0xFF for unknown, counts as status obtained.
        /// </summary>
        private const byte BATTERY_FLAG_HIGH = 0x01;
        private const byte BATTERY_FLAG_LOW = 0x02;
        private const byte BATTERY_FLAG_CRITICAL = 0x04;
        private const byte BATTERY_FLAG_CHARGING = 0x08;
        private const byte BATTERY_FLAG_NO_BATTERY = 0x80;
        private const byte BATTERY_FLAG_UNKNOWN = 0xFF;

        private const byte BATTERY_PERCENTAGE_UNKNOWN = 0xFF;
        private const UInt32 BATTERY_LIFE_UNKNOWN = 0xFFFFFFFF;

        /// <summary>
        /// Filled by CeGetSystemPowerStatusEx; the field order and the Reserved padding bytes keep
        /// each field at the byte offset the native struct uses, so reordering or removing a field
        /// would shift every value after it.
        /// </summary>
        internal struct SYSTEM_POWER_STATUS_EX
        {
            public byte ACLineStatus;
            /// <summary>
            /// The only field ActiveSyncCheck reads; zero there means the device did not report
            /// battery status.
            /// </summary>
            public byte BatteryFlag;
            public byte BatteryLifePercent;
            public byte Reserved1;
            public UInt32 BatteryLifeTime;
            public UInt32 BatteryFullLifeTime;
            public byte Reserved2;
            public byte BackupBatteryFlag;
            public byte BackupBatteryLifePercent;
            public byte Reserved3;
            public UInt32 BackupBatteryLifeTime;
            public UInt32 BackupBatteryFullLifeTime;
        }

        /// <summary>
        /// ファイル検索結果を受け取る構造体です。
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        internal class FIND_DATA
        {
            /// <summary>
            /// A class rather than a struct so Marshal.PtrToStructure hands back a reference that
            /// can be cast with as; each FILETIME is split into low/high int pairs to keep the
            /// layout flat and sequential.
            /// </summary>
            public int dwFileAttributes;
            public int ftCreationTime_dwLowDateTime;
            public int ftCreationTime_dwHighDateTime;
            public int ftLastAccessTime_dwLowDateTime;
            public int ftLastAccessTime_dwHighDateTime;
            public int ftLastWriteTime_dwLowDateTime;
            public int ftLastWriteTime_dwHighDateTime;
            public int nFileSizeHigh;
            public int nFileSizeLow;
            public int dwOID;
            /// <summary>
            /// The name is stored inline as 260 Unicode characters (520 bytes), and the marshaler
            /// stops at the terminating null; it holds only the file name, which is why MoveFiles
            /// prefixes pdaDir itself.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string sFileName;
        }
        #endregion

        #region RAPI constants

        /// <summary>処理結果：正常終了</summary>
        public const int RAPIW_GENERAL_OK = 0;
        /// <summary>処理結果：PDAとの接続失敗</summary>
        public const int RAPIW_PDA_NO_CONNECT = -100;
        /// <summary>処理結果：PDAに接続できましたがステータスを取得できない(忙しい状態)</summary>
        public const int RAPIW_PDA_CANNOT_GET_STATUS = -101;
        /// <summary>処理結果：ファイルの指定がない</summary>
        public const int RAPIW_FILE_NO_PATH = -200;
        /// <summary>処理結果：ファイルがオープンできなかった</summary>
        public const int RAPIW_FILE_CANNOT_OPEN = -201;
        /// <summary>処理結果：ファイルの中のデータが不正</summary>
        public const int RAPIW_FILE_ILLEGAL_DATA = -202;
        /// <summary>処理結果：ファイルから読み込みに失敗</summary>
        public const int RAPIW_FILE_CANNOT_READ = -203;
        /// <summary>処理結果：ファイルの中身が作成中のデータ</summary>
        public const int RAPIW_FILE_IN_WORKS_DATA = -204;
        /// <summary>処理結果：ファイルの大きさが不適切(今回は０)</summary>
        public const int RAPIW_FILE_ILLEGAL_SIZE = -205;
        /// <summary>処理結果：ファイルの書き込みに失敗</summary>
        public const int RAPIW_FILE_CANNOT_WRITE = -206;
        /// <summary>処理結果：ファイルの中身が違う</summary>
        public const int RAPIW_FILE_NOT_SAME_DATA = -207;
        /// <summary>処理結果：ファイルの削除ができなかった</summary>
        public const int RAPIW_FILE_CANNOT_DELETE = -208;
        /// <summary>処理結果：PC側のファイル読み込みに失敗</summary>
        public const int RAPIW_FILE_CANNOT_READ_PC = -209;
        /// <summary>処理結果：PDAへのファイル書き込みに失敗</summary>
        public const int RAPIW_FILE_CANNOT_WRITE_PDA = -210;
        /// <summary>処理結果：その他の処理エラー</summary>
        public const int RAPIW_GENERAL_ERROR = -900;

        #endregion

        #region RAPI

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// ActiveSyncの初期化を行います。
        /// </summary>
        /// <param name="pRapiInit">RAPIINIT構造体へのポインタ</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern HRESULT CeRapiInitEx(ref RAPIINIT pRapiInit);

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// ActiveSyncで使用したのリソース開放を行います。
        /// </summary>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern HRESULT CeRapiUninit();

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// ファイルを検索して名称などの必要なデータを取得。
        /// </summary>
        /// <param name="lpFileName">検索するパス名</param>
        /// <param name="pFindData">WIN32_FIND_DATAへのポインタ</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeFindFirstFile(string lpFileName, IntPtr pFindData);

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// 次のファイルを検索して名称などの必要なデータを取得。
        /// </summary>
        /// <param name="lpFileHandle">検索ハンドル</param>
        /// <param name="lpFindFileData">WIN32_FIND_DATAへのポインタ</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeFindNextFile(int lpFileHandle, IntPtr lpFindFileData);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ファイル検索を閉じる。
        /// </summary>
        /// <param name="lpFileHandle">検索ハンドル</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeFindClose(int lpFileHandle);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ハンドルを閉じる。
        /// </summary>
        /// <param name="hObject">閉じるハンドル</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeCloseHandle(int hObject);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ファイルのコピーを行う。
        /// </summary>
        /// <param name="lpFromPathName">コピー元ファイルのパス</param>
        /// <param name="lpToPathName">コピー先ファイルのパス</param>
        /// <param name="bFailIfExists">true=同名のファイルが存在していても上書きしない／false=上書きする</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeCopyFile(string lpFromPathName, string lpToPathName, bool bFailIfExists);

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// ファイルへのアクセス権の参照または取得を行います。
        /// </summary>
        /// <param name="lpFileName">開くファイルのパス</param>
        /// <param name="dwDesiredAccess">ファイルへのアクセスの種類</param>
        /// <param name="dwShareMode">ファイルの共有方法</param>
        /// <param name="lpSecurityAttributes">セキュリティ属性構造体</param>
        /// <param name="dwCreationDisposition">ファイルをいつどのように作成または開くかを指示するフラグ</param>
        /// <param name="dwFlagsAndAttributes">ファイルの属性とフラグ</param>
        /// <param name="hTemplateFile">テンプレート属性包含ファイルへのハンドル</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeCreateFile(
            string lpFileName,
            uint dwDesiredAccess,
            int dwShareMode,
            int lpSecurityAttributes,
            int dwCreationDisposition,
            int dwFlagsAndAttributes,
            int hTemplateFile);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ファイルデータの読み込みを行う。
        /// </summary>
        /// <param name="hFile">オープンしたファイルのハンドル</param>
        /// <param name="lpBuffer">読み込んだデータを受け取るバッファ</param>
        /// <param name="nNumberOfbytesToRead">読み取り対象のバイト数</param>
        /// <param name="lpNumberOfbytesRead">取得した byte 数を受け取る変数</param>
        /// <param name="lpOverlapped">オーバーラップ I/O の場合は0を設定</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeReadFile(
            int hFile,
            Byte[] lpBuffer,
            int nNumberOfbytesToRead,
            out int lpNumberOfbytesRead,
            int lpOverlapped);
        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// ファイルのサイズを取得します。
        /// </summary>
        /// <param name="hFile">ファイルへのハンドル</param>
        /// <param name="lpFileSizeHigh">ファイルサイズ上位 値受け取りポインタ</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern uint CeGetFileSize(IntPtr hFile, ref uint lpFileSizeHigh);

        /// <summary>
        /// Kernel32.dllからインポートしたメソッドです。
        /// オブジェクトがシグナル状態になるまで待機します。
        /// </summary>
        /// <param name="hHandle">オブジェクトへのハンドル</param>
        /// <param name="dwMilliseconds">ミリ秒のタイムアウト間隔</param>
        /// <param name="bAlertable">Ｉ／Ｏ完了コールバック関数の場合はtrue、それ以外はfalse</param>
        /// <returns>実行結果の値</returns>
        [DllImport("kernel32.dll")]
        internal static extern uint WaitForSingleObjectEx(IntPtr hHandle, uint dwMilliseconds, bool bAlertable);

        /// <summary>
        /// Rapi.dllからインポートしたメソッドです。
        /// 端末の電源情報を取得します。
        /// </summary>
        /// <param name="pStatus">システムパワーステータスへのポインタ</param>
        /// <param name="fUpdate">trueで更新要求</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern Int32 CeGetSystemPowerStatusEx(out SYSTEM_POWER_STATUS_EX pStatus, Int32 fUpdate);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ファイルの削除を行う。
        /// </summary>
        /// <param name="lpPathName">削除するファイルのパス</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeDeleteFile(string lpPathName);

        /// <summary>
        /// Rapi.dllからインポートしたメソッド
        /// ファイル書き込みを行う。
        /// </summary>
        /// <param name="hFile">オープンしたファイルのハンドル</param>
        /// <param name="lpBuffer">書き込まれるファイルのデータが記憶されているバッファへのポインタ</param>
        /// <param name="nNumberOfBytesToWrite">書き込みバイト数</param>
        /// <param name="lpNumberOfBytesWritten">実際に書き込まれたバイト数</param>
        /// <param name="lpOverlapped">オーバーラップ I/O の場合は0を設定</param>
        /// <returns>実行結果の値</returns>
        [DllImport("rapi.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
        internal static extern int CeWriteFile(
            int hFile,
            Byte[] lpBuffer,
            int nNumberOfBytesToWrite,
            out int lpNumberOfBytesWritten,
            int lpOverlapped);

        #endregion

        #region RAPI thread/events
        /// <summary>
        /// WindowsMobile端末と接続完了した時のイベント.
        /// </summary>
        public static event EventHandler Connected = null;
        /// <summary>
        /// WindowsMobile端末と切断した時のイベント.
        /// </summary>
        public static event EventHandler Disconnected = null;

        /// <summary>
        /// Set by Start and cleared by Stop; Stop calls Abort on it, so Start must have run before
        /// Stop.
        /// </summary>
        private static Thread _rapiThread = null;
        /// <summary>
        /// Volatile so the loop in rapiThread sees a change made on another thread; it starts as
        /// true, so the loop does not run until Start clears it.
        /// </summary>
        private static volatile bool _rapiThreadStop = true;
        /// <summary>
        /// Last state seen by the monitor thread; comparing each poll against it makes the events
        /// fire once per change, not on every poll.
        /// </summary>
        private static bool _connected = false;

        /// <summary>
        /// 監視スレッドを開始します.
        /// </summary>
        public static void Start()
        {
            //監視スレッド起動
            _connected = false;
            // The flag is cleared after the thread object is built and before the thread runs, so
            // the loop condition is false only once Start has finished setting up.
            _rapiThread = new Thread(new ThreadStart(rapiThread));
            _rapiThreadStop = false;
            // From here rapiThread runs on its own thread and raises the events on that thread.
            _rapiThread.Start();
        }
        /// <summary>
        /// 監視スレッドを停止します.
        /// </summary>
        public static void Stop()
        {
            //停止要求
            _rapiThreadStop = true;
            // Abort ends the thread even while it sleeps or waits inside ActiveSyncCheck, instead
            // of waiting up to 10 s for the loop to see the flag.
            _rapiThread.Abort();
            // Cleared so a later Start builds a fresh thread.
            _rapiThread = null;
        }
        /// <summary>
        /// 監視スレッドです.
        /// </summary>
        private static void rapiThread()
        {
            // One pass can spend up to 5 s waiting in ActiveSyncCheck plus the 5 s sleep, so a
            // plug-in or removal is reported roughly 5 to 10 s after it happens.
            while (_rapiThreadStop == false)
            {
                //Activesyncの状態を確認
                if (ActiveSyncCheck() == RAPIW_GENERAL_OK)
                {
                    // Only a change from disconnected to connected raises the event; staying
                    // connected raises nothing.
                    if (_connected == false)
                    {
                        //接続された
                        _connected = true;
                        // Handlers run on the monitor thread with a null sender and null args, so
                        // anything that touches UI controls has to marshal to the UI thread
                        // itself.
                        if (Connected != null) Connected(null, null);
                    }
                }
                else
                {
                    // Every non-OK code from ActiveSyncCheck, including
                    // RAPIW_PDA_CANNOT_GET_STATUS and RAPIW_GENERAL_ERROR, counts as disconnected
                    // here.
                    if (_connected == true)
                    {
                        //切断された
                        _connected = false;
                        // Raised once per change from connected to disconnected, on the monitor
                        // thread.
                        if (Disconnected != null) Disconnected(null, null);
                    }
                }
                // Poll interval of 5000 ms between checks.
                Thread.Sleep(5000);
            }
        }
        #endregion

        #region RAPIwrapmethods
        /// <summary>
        /// RAPIWrapper独自のメッセージ出力用のメソッドです。
        /// </summary>
        /// <param name="errNumber">RAPIWrapper独自エラー</param>
        /// <returns>メッセージ内容</returns>
        public static string RapiCustomErrMsg(int errNumber)
        {
            // Codes not listed in the switch, such as positive values, return this empty string.
            string message = "";
            // Each RAPIW_* constant maps to one fixed Japanese message.
            switch (errNumber)
            {
                case RAPIW_GENERAL_OK:
                    message = "処理が正常に終了しました。";
                    break;
                case RAPIW_GENERAL_ERROR:
                    message = "処理が異常終了しました。";
                    break;
                case RAPIW_PDA_NO_CONNECT:
                    message = "PDAへの接続に失敗しました。";
                    break;
                case RAPIW_PDA_CANNOT_GET_STATUS:
                    message = "PDAのステータス情報を取得を取得できませんでした。";
                    break;
                case RAPIW_FILE_NO_PATH:
                    message = "ファイルの指定がありません。";
                    break;
                case RAPIW_FILE_CANNOT_OPEN:
                    message = "ファイルを開けませんでした。";
                    break;
                case RAPIW_FILE_ILLEGAL_DATA:
                    message = "ファイルの内容が不正です。";
                    break;
                case RAPIW_FILE_CANNOT_READ:
                    message = "ファイルを読み込めませんでした。";
                    break;
                case RAPIW_FILE_IN_WORKS_DATA:
                    message = "PDAでの処理画面が実行中です。";
                    break;
                case RAPIW_FILE_CANNOT_WRITE:
                    message = "ファイルへ書き込めませんでした。";
                    break;
                case RAPIW_FILE_ILLEGAL_SIZE:
                    message = "PDAデータファイルのサイズが不正です。";
                    break;
                case RAPIW_FILE_NOT_SAME_DATA:
                    // This code is raised by FileErase_PdaFile and FileCopy_PcToPda when their
                    // byte counts differ, which is why the message speaks of size.
                    message = "比較したファイルのサイズが違います。";
                    break;
                case RAPIW_FILE_CANNOT_DELETE:
                    message = "ファイルを削除できませんでした。";
                    break;
                case RAPIW_FILE_CANNOT_READ_PC:
                    message = "PCのファイルを読み込めませんでした。";
                    break;
                case RAPIW_FILE_CANNOT_WRITE_PDA:
                    message = "PDAデータファイルへ書き込めませんでした。";
                    break;
            }
            // The caller gets the message for display; the code itself is not changed.
            return message;
        }
        /// <summary>
        /// Opens a RAPI session. CeRapiInitEx returns at once, so the session counts as open only
        /// when its event is signalled within 5 s, as ActiveSyncCheck waits for it.
        /// </summary>
        private static bool CeRapiInitAndWait(ref RAPIINIT rapiInit)
        {
            // The && short-circuits, so when CeRapiInitEx does not return S_OK the wait is skipped
            // and false is returned; callers still call CeRapiUninit on that path. The wait is
            // alertable and limited to 5000 ms.
            return CeRapiInitEx(ref rapiInit) == HRESULT.S_OK
                && WaitForSingleObjectEx((IntPtr)rapiInit.heRapiInit, 5000, true) == WAIT_OBJECT_0;
        }

        /// <summary>
        ///接続確認処理です。
        ///WindowsMobile端末と通信ができるかを確認します。
        /// </summary>
        /// <returns>実行結果の値</returns>
        public static int ActiveSyncCheck()
        {
            // Any exception, such as DllNotFoundException when rapi.dll is not installed, ends in
            // the catch below and becomes RAPIW_GENERAL_ERROR.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                // CeRapiInitEx expects the struct size here; for three ints Marshal.SizeOf gives
                // 12.
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                // Zeroed before the call; CeRapiInitEx fills the event handle and result code.
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;

                //タイムアウト時間(5000ms)
                int tout = 5000;

                // Rapi 通信準備
                CeRapiInitEx(ref rapiInit);

                // CeRapiInitEx() は非同期式。すぐに返ってしまいますので
                // パラメータの RAPIINIT 構造体にセットされたイベントハンドルを
                // ウエイトする。
                var actRet = WaitForSingleObjectEx((IntPtr)rapiInit.heRapiInit, (uint)tout, true);
                // For example, with no device attached the wait returns WAIT_TIMEOUT (258) after
                // 5000 ms, the session is released, and the caller gets RAPIW_PDA_NO_CONNECT.
                if (actRet != WAIT_OBJECT_0)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    // The same code the other operations return when their init wait fails.
                    RetCode = RAPIW_PDA_NO_CONNECT;
                    return RetCode;
                }

                // 接続先のパワー情報の詳細を取得します。
                SYSTEM_POWER_STATUS_EX PowerInfo_DetailEx;
                // The second argument 1 asks the device for fresh values rather than cached ones;
                // the decision below rests on BatteryFlag, not on the call's return value.
                CeGetSystemPowerStatusEx(out PowerInfo_DetailEx, 1);     // 詳細情報を指定 

                // 接続先のバッテリーステータスが取得できない場合は失敗扱い
                if (PowerInfo_DetailEx.BatteryFlag == 0)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    // A BatteryFlag of zero gives this code even though the device answered; any
                    // nonzero flag, such as 0x08 while charging, passes.
                    RetCode = RAPIW_PDA_CANNOT_GET_STATUS;
                    return RetCode;
                }
                // Rapi の解放処理
                CeRapiUninit();
                // The session was opened only to test the link and is released on every checked
                // path, so a later operation opens its own.
                return RAPIW_GENERAL_OK;
            }
            catch
            {
                // The session is not released here, because the exception may have come before or
                // after init.
                return RAPIW_GENERAL_ERROR;
            }
        }
        /// <summary>
        /// Pitaqアプリケーション実行中判定処理です。
        /// Pitaq独自のファイルを読み込み、ファイルの中身から状態を判断して端末で作業中か否かを判定します。
        /// </summary>
        /// <param name="fileName">フラグ記録用ファイルのパス</param>
        /// <returns>実行結果の値</returns>
        public static int PdaApp_IsActive(string fileName)
        {
            // Opens a session, reads the first byte of the given device file, and returns OK only
            // when that byte is the character 0.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                int npHandle = 0;
                uint fileSizeLow = 0;
                uint fileSizeHigh = 0;

                // Only the exact empty string is rejected; null does not equal String.Empty, so it
                // goes on to the device call.
                if (fileName == String.Empty)
                {
                    return RAPIW_FILE_NO_PATH;
                }
                // 通信接続
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    // CeRapiInitAndWait failed, so the file is never opened.
                    return RAPIW_PDA_NO_CONNECT;
                }
                // 状態指示ファイルの確認
                npHandle = CeCreateFile(
                        fileName,
                        (uint)DesiredAccess.GENERIC_READ,  // 読み込み
                        (int)ShareMode.FILE_SHARE_READ,
                        0,
                        (int)CreationDisposition.OPEN_EXISTING,  // 既にファイルが存在している場合だけオープンする設定
                        (int)FlagsAndAttributes.FILE_ATTRIBUTE_NORMAL,
                        0);
                // -1 is the invalid-handle value; no handle exists, so only the session is
                // released.
                if (npHandle == -1)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_FILE_CANNOT_OPEN;
                }

                // ファイルサイズ取得
                fileSizeLow = CeGetFileSize((System.IntPtr)npHandle, ref fileSizeHigh);
                // A zero low size word counts as illegal data, so an empty flag file never reaches
                // the byte check.
                if (fileSizeLow == 0)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    // Reported as RAPIW_FILE_ILLEGAL_DATA here, where the copy methods report a
                    // zero size as RAPIW_FILE_ILLEGAL_SIZE.
                    return RAPIW_FILE_ILLEGAL_DATA;
                }

                // データ読み込み
                int dataLen;
                // The buffer length is the low and high size words added together; for a 37-byte
                // file the high word is 0 and the buffer holds 37 bytes.
                Byte[] buffer = new Byte[fileSizeLow + fileSizeHigh];
                // CeReadFile returns nonzero on success, so zero means the read failed.
                if (CeReadFile(npHandle, buffer, (int)(fileSizeLow + fileSizeHigh), out dataLen, 0) == 0)
                {
                    // 読み込み失敗
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_FILE_CANNOT_READ;
                }
                // 先頭1バイトをASCIIで文字列に変換
                string stateFlg = Encoding.ASCII.GetString(buffer, 0, 1);
                // Only the byte for the character 0 means idle; 1 or any other byte gives
                // RAPIW_FILE_IN_WORKS_DATA, and because Encoding.ASCII turns bytes above 0x7F into
                // a question mark, those count as in use too.
                if ("0" != stateFlg)
                {
                    // 作業中
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_FILE_IN_WORKS_DATA;
                }
                else
                {
                    // On the idle path the handle and session are released before the OK code is
                    // returned.
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                }

                // Still RAPIW_GENERAL_OK, since every other outcome returned earlier.
                return RetCode;
            }
            catch
            {
                return RAPIW_GENERAL_ERROR;
            }
        }
        /// <summary>
        /// PDAからファイルを取得する処理です。
        /// </summary>
        /// <param name="pdaFileName">PDAファイルパス</param>
        /// <param name="pcFileName">PCファイルパス</param>
        /// <returns>実行結果の値</returns>
        public static int FileCopy_PdaToPc(String pdaFileName, String pcFileName)
        {
            // Reads the whole device file into memory in one CeReadFile call, then writes it to
            // pcFileName on the PC.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                int npHandle = 0;
                uint fileSizeLow = 0;
                uint fileSizeHigh = 0;

                // Rapi 通信準備
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_PDA_NO_CONNECT;
                    return RetCode;
                }
                // OPEN_EXISTING with read access, so a missing device file gives -1 and
                // RAPIW_FILE_CANNOT_OPEN.
                npHandle = CeCreateFile(
                        pdaFileName,
                        (uint)DesiredAccess.GENERIC_READ,
                        (int)ShareMode.FILE_SHARE_READ,
                        0,
                        (int)CreationDisposition.OPEN_EXISTING,  // 既にファイルが存在している場合だけオープンする設定
                        (int)FlagsAndAttributes.FILE_ATTRIBUTE_NORMAL,
                        0);
                if (npHandle == -1)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_OPEN;
                    return RetCode;
                }
                // PDA側のファイルサイズを取得
                fileSizeLow = CeGetFileSize((System.IntPtr)npHandle, ref fileSizeHigh);
                // A zero-length device file is refused here, so the PC file is never created or
                // truncated for it.
                if (fileSizeLow == 0)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_ILLEGAL_SIZE;
                    return RetCode;
                }
                // ファイル読込
                int dataLen;
                // Sized as the sum of the two size words, the same rule as in PdaApp_IsActive.
                Byte[] buffer = new Byte[fileSizeLow + fileSizeHigh];
                // Zero from CeReadFile is a failed read; nonzero lets the buffer be written out.
                if (CeReadFile(npHandle, buffer, (int)(fileSizeLow + fileSizeHigh), out dataLen, 0) == 0)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_READ;
                    return RetCode;
                }

                try
                {
                    // FileMode.Create creates the PC file or truncates an existing one; the folder
                    // must already exist, otherwise File.Open throws and the catch returns
                    // RAPIW_FILE_CANNOT_WRITE.
                    using (BinaryWriter sw = new BinaryWriter(File.Open(pcFileName, FileMode.Create)))
                    {
                        // Writes the whole buffer, so the PC file length equals the buffer length.
                        sw.Write(buffer);
                        sw.Flush();
                        sw.Close();
                    }
                }
                catch
                {
                    // The device handle is still open when the PC write fails, so it is closed
                    // here before the session is released.
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_WRITE;
                    return RetCode;
                }
                // Handle and session are released only after the PC file is written, so the device
                // file stays open for the whole copy.
                CeCloseHandle(npHandle);
                // Rapi の解放処理
                CeRapiUninit();

                return RetCode;
            }
            catch
            {
                return RAPIW_GENERAL_ERROR;
            }
        }
        /// <summary>
        /// ファイルサイズ取得処理です。
        /// PDA本体からファイルのサイズを取得します。
        /// </summary>
        /// <param name="fileName">ファイルパス</param>
        /// <param name="fileSizeLow">返却ファイルサイズの下位bit</param>
        /// <param name="fileSizeHigh">返却ファイルサイズの上位bit</param>
        /// <returns>実行結果の値</returns>
        public static int FileSize_PdaFile(String fileName, ref uint fileSizeLow, ref uint fileSizeHigh)
        {
            // Reports the two size words of a device file through the ref parameters, using its
            // own session.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                int npHandle = 0;
                // Local copies, so the caller's ref values change only when every step succeeds.
                uint sizeLow = 0;
                uint sizeHigh = 0;

                // Rapi 通信準備
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_PDA_NO_CONNECT;
                }
                npHandle = CeCreateFile(
                        fileName,
                        (uint)DesiredAccess.GENERIC_READ,
                        (int)ShareMode.FILE_SHARE_READ,
                        0,
                        (int)CreationDisposition.OPEN_EXISTING,  // 既にファイルが存在している場合だけオープンする設定
                        (int)FlagsAndAttributes.FILE_ATTRIBUTE_NORMAL,
                        0);
                if (npHandle == -1)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_FILE_CANNOT_OPEN;
                }
                // PDA側のファイルサイズを取得
                sizeLow = CeGetFileSize((System.IntPtr)npHandle, ref sizeHigh);
                // A zero low word gives RAPIW_FILE_ILLEGAL_SIZE, so an empty device file is
                // reported as an error, not as size 0.
                if (sizeLow == 0)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_FILE_ILLEGAL_SIZE;
                }
                // The handle was opened only to read the size and is closed right away.
                CeCloseHandle(npHandle);
                // Rapi の解放処理
                CeRapiUninit();

                // The outputs are written only after the handle and session are released, on the
                // success path.
                fileSizeLow = sizeLow;
                fileSizeHigh = sizeHigh;
                return RetCode;
            }
            catch
            {
                return RAPIW_GENERAL_ERROR;
            }
        }

        /// <summary>
        /// PDA本体からファイルを消去します。
        /// </summary>
        /// <param name="pdaFileName">PDAファイルパス</param>
        /// <param name="pcFileName">PCファイルパス</param>
        /// <returns>実行結果の値</returns>
        public static int FileErase_PdaFile(String pdaFileName, String pcFileName)
        {
            // Deletes the device file only when its size matches the PC copy; pcFileName is used
            // only for that comparison.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                uint fileSizeLow = 0;
                uint fileSizeHigh = 0;

                // PDA側のファイルサイズを取得
                RetCode = FileSize_PdaFile(pdaFileName, ref fileSizeLow, ref fileSizeHigh);
                // FileSize_PdaFile opened and released its own session, so its error code is
                // passed back unchanged.
                if (RetCode != RAPIW_GENERAL_OK)
                {
                    return RetCode;
                }
                // 同サイズ確認
                FileInfo fi = new FileInfo(pcFileName);
                // For example, a 1024-byte device file against a 1000-byte PC file returns
                // RAPIW_FILE_NOT_SAME_DATA and leaves the device file in place; a missing PC file
                // makes fi.Length throw, and the catch returns RAPIW_FILE_CANNOT_DELETE's sibling
                // RAPIW_GENERAL_ERROR.
                if ((fileSizeLow + fileSizeHigh) != fi.Length)
                {
                    return RAPIW_FILE_NOT_SAME_DATA;
                }

                // A second session is opened for the delete, because the size check already
                // released its own.
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    return RAPIW_PDA_NO_CONNECT;
                }
                // 消去
                if (0 == CeDeleteFile(pdaFileName))
                {
                    // CeDeleteFile returns zero on failure; only the session has to be released,
                    // since no file handle was opened here.
                    CeRapiUninit();
                    return RAPIW_FILE_CANNOT_DELETE;
                }
                else
                {
                    CeRapiUninit();
                }
                // RetCode still holds RAPIW_GENERAL_OK from the size check.
                return RetCode;
            }
            catch
            {
                return RAPIW_GENERAL_ERROR;
            }
        }
        /// <summary>
        /// PCから端末へファイルを送信します。
        /// </summary>
        /// <param name="pcFileName">PCファイルパス</param>
        /// <param name="pdaFileName">PDAファイルパス</param>
        /// <returns>実行結果の値</returns>
        public static int FileCopy_PcToPda(String pcFileName, String pdaFileName)
        {
            // Reads the whole PC file, writes it to the device with CREATE_ALWAYS, then checks the
            // bytes written and the device file size against the PC length.
            try
            {
                int RetCode = RAPIW_GENERAL_OK;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                int npHandle = 0;
                uint fileSizeLow = 0;
                uint fileSizeHigh = 0;

                // Rapi 通信準備
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // No PC file has been touched yet, so only the session is released.
                    CeRapiUninit();
                    return RAPIW_PDA_NO_CONNECT;
                }

                // PC側ファイル読み込み
                int dataLen;
                Byte[] buffer;
                FileInfo fi;

                try
                {
                    // A missing PC file makes the fi.Length read on the next line throw, which the
                    // catch turns into RAPIW_FILE_CANNOT_READ_PC.
                    fi = new FileInfo(pcFileName);
                    // The buffer holds the whole file, so its length equals the PC file size.
                    buffer = new Byte[fi.Length];
                }
                catch
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_READ_PC;
                    return RetCode;
                }

                try
                {
                    // FileMode.Open requires the PC file to exist; any open or read exception
                    // gives RAPIW_FILE_CANNOT_READ_PC.
                    using (BinaryReader sr = new BinaryReader(File.Open(pcFileName, FileMode.Open)))
                    {
                        // A single Read call for fi.Length bytes into the buffer.
                        sr.Read(buffer, 0, (int)fi.Length);
                        sr.Close();
                    }
                }
                catch
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_READ_PC;
                    return RetCode;
                }

                // ファイルオープン
                npHandle = CeCreateFile(
                        pdaFileName,
                        (uint)DesiredAccess.GENERIC_WRITE,
                        (int)ShareMode.FILE_SHARE_WRITE,
                        0,
                        (int)CreationDisposition.CREATE_ALWAYS,  // 常にオープンして中身を作りなおす
                        (int)FlagsAndAttributes.FILE_ATTRIBUTE_NORMAL,
                        0);
                // CREATE_ALWAYS above truncates an existing device file or creates a new one; -1
                // means it could be neither opened nor created.
                if (npHandle == -1)
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_OPEN;
                    return RetCode;
                }

                // ファイルへの書き込み
                if (CeWriteFile(npHandle, buffer, (int)fi.Length, out dataLen, 0) == 0)
                {
                    // 書き込み失敗
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_CANNOT_WRITE_PDA;
                    return RetCode;
                }
                // The byte count written must equal the PC length; for example, 2048 requested but
                // 2000 written gives RAPIW_FILE_ILLEGAL_SIZE.
                if (dataLen != (int)fi.Length)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_ILLEGAL_SIZE;
                    return RetCode;
                }

                // 書き込み後、ファイルへアクセスして同じファイルかを確認
                // ファイルサイズ取得
                fileSizeLow = CeGetFileSize((System.IntPtr)npHandle, ref fileSizeHigh);
                // The size is read back on the same handle after writing; an empty PC file writes
                // 0 bytes, passes the check above, and ends here with RAPIW_FILE_ILLEGAL_SIZE.
                if (fileSizeLow == 0)
                {
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_ILLEGAL_SIZE;
                    return RetCode;
                }
                // ファイルが同じかを確認する
                if ((int)(fileSizeLow + fileSizeHigh) != (int)fi.Length)
                {
                    // The two device size words, added, must equal the PC length; a mismatch gives
                    // RAPIW_FILE_NOT_SAME_DATA.
                    CeCloseHandle(npHandle);
                    // Rapi の解放処理
                    CeRapiUninit();
                    RetCode = RAPIW_FILE_NOT_SAME_DATA;
                    return RetCode;
                }
                // Every check passed, so the handle and session are released and OK is returned.
                CeCloseHandle(npHandle);
                // Rapi の解放処理
                CeRapiUninit();

                return RetCode;
            }
            catch
            {
                return RAPIW_GENERAL_ERROR;
            }
        }

        /// <summary>
        /// PDAから指定ファイルを移動してくる処理です。
        /// 名称指定にはワイルドカードが使用可能です。
        /// </summary>
        /// <param name="pdaDir">PDAフォルダパス</param>
        /// <param name="pdaFileName">PDAファイル名</param>
        /// <param name="pcDir">PCフォルダパス</param>
        /// <returns>移動したファイル名の一覧</returns>
        public static List<string> MoveFiles(string pdaDir, string pdaFileName, string pcDir)
        {
            // Created outside the try, so the catch can return the names moved before an
            // exception.
            List<string> files = new List<string>();
            try
            {
                // Template whose marshaled layout fills the unmanaged search buffer.
                RAPI.FIND_DATA rapiData = new FIND_DATA();
                // Holds the search handle from CeFindFirstFile, which CeFindNextFile and
                // CeFindClose later use.
                int RetCode = 0;
                RAPIINIT rapiInit = new RAPIINIT();
                rapiInit.cbsize = Marshal.SizeOf(rapiInit);
                rapiInit.heRapiInit = 0;
                rapiInit.hrRapiInit = 0;
                int npHandle = 0;
                uint fileSizeLow = 0;
                uint fileSizeHigh = 0;

                // Rapi 通信準備
                if (!CeRapiInitAndWait(ref rapiInit))
                {
                    // Rapi の解放処理
                    CeRapiUninit();
                    // With no connection the list is empty, the same result as a pattern with no
                    // matches.
                    return files;
                }

                // 検索用構造体生成
                int rapiDataSize = Marshal.SizeOf(rapiData);
                // Unmanaged buffer for one search result: 10 ints (40 bytes) plus the 520-byte
                // name, so 560 bytes.
                IntPtr pOut = Marshal.AllocCoTaskMem(rapiDataSize);
                // false because the fresh memory holds no earlier structure to release.
                Marshal.StructureToPtr(rapiData, pOut, false);

                // 指定ファイル抽出
                // *.lstとか指定可能
                RetCode = CeFindFirstFile(pdaDir + @"\" + pdaFileName, pOut);
                // -1 means no file matched or the search failed; the buffer and session are
                // released and the empty list returned.
                if (RetCode == -1)
                {
                    Marshal.FreeCoTaskMem(pOut);
                    // Rapi の解放処理
                    CeRapiUninit();
                    return files;
                }
                // A do-while because CeFindFirstFile has already placed the first match in pOut.
                do
                {
                    // 検索結果を取得
                    rapiData = Marshal.PtrToStructure(pOut, typeof(RAPI.FIND_DATA)) as RAPI.FIND_DATA;

                    // ファイルを開く
                    npHandle = CeCreateFile(
                            pdaDir + @"\" + rapiData.sFileName,
                            (uint)DesiredAccess.GENERIC_READ,  // 読み込み
                            (int)ShareMode.FILE_SHARE_READ,
                            0,
                            (int)CreationDisposition.OPEN_EXISTING,  // 既にファイルが存在している場合だけオープンする設定
                            (int)FlagsAndAttributes.FILE_ATTRIBUTE_NORMAL,
                            0);
                    // In a do-while, continue jumps to the while condition, so CeFindNextFile
                    // still moves on to the next match after a skipped file.
                    if (npHandle == -1)
                    {
                        continue;
                    }

                    // ファイルサイズ取得
                    fileSizeLow = CeGetFileSize((System.IntPtr)npHandle, ref fileSizeHigh);
                    // Zero-length files are skipped and stay on the device.
                    if (fileSizeLow == 0)
                    {
                        CeCloseHandle(npHandle);
                        continue;
                    }

                    // データ読み込み
                    int dataLen;
                    // Sized from the two size words, the same way as in FileCopy_PdaToPc.
                    Byte[] buffer = new Byte[fileSizeLow + fileSizeHigh];
                    // A failed read skips the file and leaves it on the device.
                    if (CeReadFile(npHandle, buffer, (int)(fileSizeLow + fileSizeHigh), out dataLen, 0) == 0)
                    {
                        // 読み込み失敗
                        CeCloseHandle(npHandle);
                        continue;
                    }
                    try
                    {
                        // Checked for every file, so the PC folder is created on the first file
                        // that is read.
                        if (!Directory.Exists(pcDir))
                        {
                            Directory.CreateDirectory(pcDir);
                        }
                        // The device file name is joined to pcDir; FileMode.Create overwrites a PC
                        // file of the same name.
                        using (BinaryWriter sw = new BinaryWriter(File.Open(Path.Combine(pcDir, rapiData.sFileName), FileMode.Create)))
                        {
                            sw.Write(buffer);
                            sw.Flush();
                            sw.Close();
                        }
                    }
                    catch
                    {
                        // A PC write error skips this file; the device copy is kept and the loop
                        // goes on.
                        CeCloseHandle(npHandle);
                        continue;
                    }
                    // The read handle is closed before CeDeleteFile is asked to remove the same
                    // file.
                    CeCloseHandle(npHandle);

                    // 移動完了したので元のファイルを削除
                    if (0 != CeDeleteFile(pdaDir + @"\" + rapiData.sFileName))
                    {
                        // A name is listed only when the PC copy was written and the device file
                        // deleted, so the list holds completed moves.
                        files.Add(rapiData.sFileName);
                    }
                    else
                    {
                        // If the device delete fails, the PC copy is removed, so the file stays
                        // only on the device and is not listed.
                        File.Delete(Path.Combine(pcDir, rapiData.sFileName));
                    }
                } while (0 != CeFindNextFile(RetCode, pOut));
                // Freed after the search loop ends, once CeFindNextFile returns zero.
                Marshal.FreeCoTaskMem(pOut);
                // The search handle is closed before the session is released.
                CeFindClose(RetCode);
                // Rapi の解放処理
                CeRapiUninit();

                // Names of the files moved, in the order the search returned them.
                return files;
            }
            catch
            {
                // An exception mid-loop still returns the names moved before it.
                return files;
            }
        }
        #endregion
    }
}
