/*
 * Wraps a native reader driver and calls its exported functions with one fixed port number. Open
 * and Close report success when the driver returns zero, while Reset ignores the driver's result.
 * Each Polling call tries one of three search settings and returns the identifier bytes of the
 * found target as an uppercase hex string, or an empty string if nothing is found. After a miss,
 * the next call moves on to the next setting. ReadBlock and WriteBlock exchange short command
 * frames with target number 1.
 */
using System;
using System.Runtime.InteropServices;
using System.Timers;
using System.Windows.Forms;
using Cursor = System.Windows.Forms.Cursor;
using Cursors = System.Windows.Forms.Cursors;

namespace SynoLin
{
    public class TOKINLib
    {
        /// <summary>
        /// Index of the search setting that Polling tries next. It is kept across calls and cycles
        /// 0, 1, 2 and then back to 0.
        /// </summary>
        private int _tg = 0;
        [DllImport("ITRWDRIVER.DLL")]
        private static extern int RW_Open(byte bPortNumber);

        [DllImport("ITRWDRIVER.DLL")]
        private static extern int RW_Close(byte bPortNumber);

        [DllImport("ITRWDRIVER.DLL")]
        private static extern int RW_Reset(byte bPortNumber);

        [DllImport("ITRWDRIVER.DLL")]
        private static extern int RW_PassiveTarget(byte bPortNumber, byte bMaxTg, byte bBrTy, byte bInitDataLen, byte[] lpbInitData, ref byte lpbNbTg, ref byte lpbTg, ref byte lpbTargetDataLen, byte[] lpbTargetData);

        [DllImport("ITRWDRIVER.DLL")]
        private static extern int RW_DataExchange(byte bPortNumber, byte bTg, short wSendDataLen, byte[] lpbSendData, ref short lpwReceiveDataLen, byte[] lpbReceiveData, ref byte lpbStatus);


        /// <summary>
        /// Init data used by settings 0 and 1. Setting 1 passes five bytes of it, while setting 0
        /// passes it with a declared length of zero.
        /// </summary>
        private byte[] InitDataF = new byte[]
        {
            0,
            byte.MaxValue,
            byte.MaxValue,
            0,
            0
        };

        /// <summary>
        /// A single zero byte that setting 2 passes as its init data.
        /// </summary>
        private byte[] InitDataB = new byte[1];

        public bool Open()
        {
            return TOKINLib.RW_Open(101) == 0;
        }

        public bool Close()
        {
            return TOKINLib.RW_Close(101) == 0;
        }

        public void Reset()
        {
            TOKINLib.RW_Reset(101);
        }

        public string Polling()
        {
            byte b = 0;
            byte b2 = 0;
            byte b3 = 0;
            byte[] lpbReceiveData = new byte[128];
            int num = 0;
            // Each case asks for at most one target. It accepts the result only when the driver
            // returns zero, exactly one target is found and the returned data length is above that
            // case's minimum.
            switch (_tg)
            {
                case 0:
                    num = TOKINLib.RW_PassiveTarget(101, 1, 0, 0, this.InitDataF, ref b, ref b2, ref b3, lpbReceiveData);
                    if (num == 0 && b == 1 && b3 > 8)
                    {
                        // The identifier length is read from byte 3 and the identifier starts at
                        // byte 4. For example, if byte 3 holds 8, then eight bytes are returned as
                        // 16 hex characters with the dashes removed.
                        return BitConverter.ToString(lpbReceiveData, 4, lpbReceiveData[3]).ToUpper().Replace("-", "");
                    }
                    break;
                case 1:
                    num = TOKINLib.RW_PassiveTarget(101, 1, 1, 5, this.InitDataF, ref b, ref b2, ref b3, lpbReceiveData);
                    if (num == 0 && b == 1 && b3 > 17)
                    {
                        // Takes a fixed 8 bytes starting at offset 2, which gives a 16-character
                        // hex string.
                        return BitConverter.ToString(lpbReceiveData, 2, 8).ToUpper().Replace("-", "");
                    }
                    break;
                case 2:
                    num = TOKINLib.RW_PassiveTarget(101, 1, 3, 1, this.InitDataB, ref b, ref b2, ref b3, lpbReceiveData);
                    if (num == 0 && b == 1 && b3 > 12)
                    {
                        // Takes a fixed 4 bytes starting at offset 1, which gives an 8-character
                        // hex string.
                        return BitConverter.ToString(lpbReceiveData, 1, 4).ToUpper().Replace("-", "");
                    }
                    break;
            }


            // This is reached only on a miss. A successful poll keeps the same setting for the
            // next call, while a miss moves on to the next one.
            this._tg++;
            if (_tg > 2)
            {
                _tg = 0;
            }
            // Only this status raises an exception, with the message "disconnect", and the index
            // has already advanced by then. Any other miss resets the reader and returns an empty
            // string.
            if (num == 41217)
            {
                throw new Exception ("disconnect");
            }
            this.Reset();
            return "";
        }

        public byte[] ReadBlock(int block)
        {
            byte[] array = new byte[32];
            short num = 0;
            byte b = 0;
            // Sends a two-byte command, with the block number truncated to a byte. It returns the
            // 32-byte buffer only when the exchange succeeds and more than 3 bytes come back, and
            // returns null otherwise.
            return TOKINLib.RW_DataExchange(101, 1, 2, new byte[]
            {
                48,
                (byte)block
            }, ref num, array, ref b) == 0 && num > 3 ? array : null;
        }

        public bool WriteBlock(int block, byte[] data)
        {
            // The frame is a command byte, the block number and the first four bytes of data. So
            // data needs at least four bytes or indexing throws IndexOutOfRangeException, and any
            // bytes after the fourth are ignored.
            byte[] array = new byte[]
            {
                162,
                (byte)block,
                data[0],
                data[1],
                data[2],
                data[3]
            };
            byte[] lpbReceiveData = new byte[32];
            short num = 0;
            byte b = 0;
            // Success depends only on the driver's return code. The received bytes and the status
            // byte are not checked.
            return TOKINLib.RW_DataExchange(101, 1, 6, array, ref num, lpbReceiveData, ref b) == 0;
        }
    }
}
