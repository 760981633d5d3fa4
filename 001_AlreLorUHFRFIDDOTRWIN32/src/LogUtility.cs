/*
 * Holds a constant log file name and a lock object for log output.
 */
namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    /// <summary>
    /// ログ出力ユーティリティ
    /// </summary>
    internal static class LogUtility
    {
        private const string LOG_FILENAME = @"G:\dotr_log.txt";

        private static object _syncObj = new object();
    }
}
