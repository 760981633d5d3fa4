/*
 * Talks to a RED4 reader attached as a HID-to-UART device, found by VID and PID, and reports newly
 * seen EPCs via OnFindTag. Start turns its argument into a power value and launches a thread. When
 * a device is present, the thread opens it and sends the _SetRegion, _SetPower and _StartAutoRead2
 * frames. It then loops reading frames, tracks tags in _tagList and expires those unseen for over
 * 3000 ms. write appends a CRC16 to each frame, and read reassembles incoming bytes into one
 * frame. On leaving its loop the thread sends _StopAutoRead2, and Stop then closes the handle.
 */
using Phychips.Driver;
using Phychips.Rcp;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace SynoLin
{
    public class RED4 : HandyClass
    {
        public RED4()
        {

        }

        /// <summary>
        /// Used both to count matching devices and to open the first one.
        /// </summary>
        const ushort VID = 0x10C4;
        const ushort PID = 0xEA80;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;

        int _pow;
        byte[] _SetRegion = { 0xbb, 0x00, 0x07, 0x00, 0x01, 0x41, 0x7e };
        /// <summary>
        /// Byte 6 is overwritten with _pow before each send.
        /// </summary>
        byte[] _SetPower = { 0xbb, 0x00, 0x16, 0x00, 0x02, 0x00, 0xc8, 0x7e };
        byte[] _StartAutoRead2 = { 0xbb, 0x00, 0x36, 0x00, 0x05, 0x02, 0x00, 0x00, 0x00, 0x00, 0x7e };
        byte[] _StopAutoRead2 = { 0xbb, 0x00, 0x37, 0x00, 0x00, 0x7e };

        /// <summary>
        /// Zero means no device is open. The thread opens and closes the handle, and Stop releases
        /// it.
        /// </summary>
        IntPtr _hidUart = IntPtr.Zero;
        Hashtable _tagList = new Hashtable();

        public override void SendData(string data)
        {

        }

        public override void SendIndex(int index)
        {

        }

        /// <summary>
        /// The argument is a power step: _pow = port * 5 + 150, clamped to 150..240. For example,
        /// 10 gives 200, and 20 gives 250, which is cut to 240.
        /// </summary>
        public override void Start(int port)
        {
            _pow = port * 5 + 150;
            if (_pow > 240)
            {
                _pow = 240;
            }
            if (_pow < 150)
            {
                _pow = 150;
            }

            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Does nothing if the reader was never started. The thread sends the stop frame on its way
        /// out, so it is joined, for up to 5 s, before the handle is closed.
        /// </summary>
        public override void Stop()
        {
            if (_liveCheckThread == null)
            {
                return;
            }

            _liveThreadStop = true;
            _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            if(_hidUart != IntPtr.Zero)
            {
                bool isOpend = false;
                if (SLABHIDTOUART.HidUart_IsOpened(_hidUart, ref isOpend) == 0 && isOpend)
                {
                    SLABHIDTOUART.HidUart_Close(_hidUart);
                }
                _hidUart = IntPtr.Zero;
            }

            OnDisconnected();
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                if(_hidUart == IntPtr.Zero)
                {
                    uint nb = 0;
                    SLABHIDTOUART.HidUart_GetNumDevices(ref nb, VID, PID);
                    if (nb > 0)
                    {
                        if (SLABHIDTOUART.HidUart_Open(ref _hidUart, 0, VID, PID) == 0)  //Open a device based on VID,PID,index
                        {
                            SLABHIDTOUART.HidUart_SetTimeouts(_hidUart, 100, 2000);

                            // Power must be in place before _SetPower is written. Each command
                            // waits for one reply, and the reply's content is discarded.
                            _SetPower[6] = (byte)_pow;
                            write(_SetRegion);
                            read(true);
                            write(_SetPower);
                            read(true);
                            write(_StartAutoRead2);
                            read(true);
                            // A fresh session reports every tag again.
                            _tagList.Clear();

                            OnConnected();
                        }
                        else
                        {
                            // A failed open resets the handle, so the next pass retries after the
                            // 2 s sleep.
                            _hidUart = IntPtr.Zero;
                        }
                    }
                }
                else
                {
                    // An empty result means no tag frame arrived. The device count then tells a
                    // quiet reader from an unplugged one; only when no device remains is the
                    // handle closed and OnDisconnected raised.
                    string epc = read(false);
                    if (epc.Length == 0)
                    {
                        uint nd = 0;
                        SLABHIDTOUART.HidUart_GetNumDevices(ref nd, VID, PID);
                        if (nd == 0)
                        {
                            SLABHIDTOUART.HidUart_Close(_hidUart);
                            _hidUart = IntPtr.Zero;
                            OnDisconnected();
                        }
                    }
                    else if (_tagList.ContainsKey(epc))
                    {
                        _tagList[epc] = Environment.TickCount;
                    }
                    else
                    {
                        _tagList.Add(epc, Environment.TickCount);
                        OnFindTag(epc);
                    }
                }

                //清除过期的标签
                if(_tagList.Count > 0)
                {
                    List<string> removeTagList = new List<string>();
                    foreach (string key in _tagList.Keys)
                    {
                        if (Environment.TickCount - (int)_tagList[key] > 3000)
                        {
                            removeTagList.Add(key);
                        }
                    }
                    foreach (string key in removeTagList)
                    {
                        _tagList.Remove(key);
                    }
                }

                // The loop sleeps only while no device is open; while one is open, the loop is
                // paced by read's attempts.
                if (_hidUart == IntPtr.Zero)
                {
                    Thread.Sleep(2000);
                }
            }

            // A device that is still open is told to stop auto reading before the thread exits.
            if(_hidUart != IntPtr.Zero)
            {
                write(_StopAutoRead2);
                read(true);
            }
        }

        bool write(byte[] data)
        {
            // The CRC16 covers the whole frame, start and end bytes included. Its bytes are
            // reversed on little-endian hosts so the most significant byte is sent first, and the
            // first two are appended after the frame.
            byte[] crc = BitConverter.GetBytes(CRCCalculator.Cal_CRC16(data));
            if (BitConverter.IsLittleEndian)
            {
                Array.Reverse(crc);
            }

            byte[] sndData = new byte[data.Length + 2];
            Array.Copy(data, 0, sndData, 0, data.Length);
            Array.Copy(crc, 0, sndData, data.Length, 2);

            uint bytesWritten = 0;
            // Success means HidUart_Write returned status 0.
            if (SLABHIDTOUART.HidUart_Write(_hidUart, sndData, (uint)sndData.Length, ref bytesWritten) == 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Reassembles one frame byte by byte. With wait set, read makes 21 attempts before the
        /// first byte arrives; without it, one attempt. Every byte received allows 21 more
        /// attempts.
        /// </summary>
        string read(bool wait)
        {
            string result = "";

            byte[] recBuf = new byte[1];
            byte[] recData = new byte[1024];
            int pos = 0;
            uint bytesRead = 0;
            int timeout = wait ? 20 : 0;
            int len = 0;
            while (timeout-- >= 0)
            {
                if (SLABHIDTOUART.HidUart_Read(_hidUart, recBuf, 1, ref bytesRead) == 0 && bytesRead > 0)
                {
                    timeout = 20;
                    recData[pos] = recBuf[0];
                    // Bytes before a 0xbb start byte are dropped; the start byte is kept at index
                    // 0.
                    if (pos == 0)
                    {
                        if (recBuf[0] == 0xbb)
                        {
                            pos++;
                        }
                        continue;
                    }

                    // Indices 3 and 4 hold the payload length, high byte first.
                    if (pos == 3)
                    {
                        len += recBuf[0] * 256;
                    }
                    if (pos == 4)
                    {
                        len += recBuf[0];
                    }

                    pos++;

                    // Index 5 + len must hold 0x7e. Otherwise the frame is abandoned and the
                    // search for a start byte begins again.
                    if (pos > 5 && pos == 5 + len + 1 && recBuf[0] != 0x7e)
                    {
                        pos = 0;
                        len = 0;
                        continue;
                    }

                    // Two CRC bytes follow the end byte, so a frame is complete at len + 8 bytes;
                    // e.g. len 14 gives 22.
                    if (pos > 5 && pos == 5 + len + 3)
                    {
                        byte[] rec = new byte[pos];
                        Array.Copy(recData, rec, pos);

                        if (recData[1] == 0x02 && recData[2] == 0x22) //标签数据
                        {
                            // For tag frames, the hex skips the first 7 bytes (14 characters) and
                            // takes len - 2 bytes, so len 14 yields 24 hex characters. Any other
                            // complete frame ends the read with an empty result.
                            result = BitConverter.ToString(rec).Replace("-", "").Substring(14, (len - 2) * 2);
                        }

                        break;
                    }
                }
            }

            return result;
        }
    }
}
