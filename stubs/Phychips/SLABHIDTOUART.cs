// Stand-in for the Phychips driver's SLABHIDTOUART wrapper (a USB HID-to-UART bridge with an RCP
// reader module behind it): the calls RED4 makes. The bridge is attached while SYNOLIN_TAGS_PHYCHIPS
// names an existing file. The module answers each command frame with a short reply and, while auto
// read runs, sends one tag frame (BB 02 22 ... 7E CRC) per line of that file every half second
// (see stubs/TagFile/TagFile.cs).
using System;
using System.Collections.Generic;
using System.Threading;
using StubTags;

namespace Phychips.Driver
{
    public static class SLABHIDTOUART
    {
        const string SDK = "PHYCHIPS";
        const int HID_UART_SUCCESS = 0;
        const int HID_UART_DEVICE_NOT_FOUND = 1;
        const int HID_UART_INVALID_HANDLE = 2;

        static readonly Queue<byte> _fromModule = new Queue<byte>();
        static IntPtr _opened = IntPtr.Zero;
        static bool _autoRead;
        static int _lastRound;
        static uint _readTimeout = 100;

        /// <summary>
        /// The stub ignores vid and pid and counts one device while the tag file exists, whereas
        /// the library counts only devices that match them.
        /// </summary>
        public static int HidUart_GetNumDevices(ref uint numDevices, ushort vid, ushort pid)
        {
            numDevices = TagFile.Present(SDK) ? 1u : 0u;
            return HID_UART_SUCCESS;
        }

        public static int HidUart_Open(ref IntPtr device, uint index, ushort vid, ushort pid)
        {
            lock (_fromModule)
            {
                if (index != 0 || !TagFile.Present(SDK) || _opened != IntPtr.Zero)
                {
                    return HID_UART_DEVICE_NOT_FOUND;
                }
                _opened = device = new IntPtr(1);
                _fromModule.Clear();
                _autoRead = false;
                return HID_UART_SUCCESS;
            }
        }

        public static int HidUart_SetTimeouts(IntPtr device, uint readTimeout, uint writeTimeout)
        {
            _readTimeout = readTimeout;
            return device == _opened ? HID_UART_SUCCESS : HID_UART_INVALID_HANDLE;
        }

        public static int HidUart_IsOpened(IntPtr device, ref bool opened)
        {
            opened = device != IntPtr.Zero && device == _opened;
            return HID_UART_SUCCESS;
        }

        public static int HidUart_Close(IntPtr device)
        {
            lock (_fromModule)
            {
                if (device != _opened) return HID_UART_INVALID_HANDLE;
                _opened = IntPtr.Zero;
                return HID_UART_SUCCESS;
            }
        }

        public static int HidUart_Write(IntPtr device, byte[] buffer, uint numBytesToWrite, ref uint numBytesWritten)
        {
            lock (_fromModule)
            {
                if (device != _opened || !TagFile.Present(SDK)) return HID_UART_INVALID_HANDLE;
                numBytesWritten = numBytesToWrite;
                // A command frame: BB 00 <code> <len> ... 7E CRC. The reply carries the same code
                // and a one-byte success argument.
                if (numBytesToWrite >= 7 && buffer[0] == 0xBB && buffer[1] == 0x00)
                {
                    if (buffer[2] == 0x36) _autoRead = true;
                    if (buffer[2] == 0x37) _autoRead = false;
                    Send(0x01, buffer[2], new byte[] { 0x00 });
                }
                return HID_UART_SUCCESS;
            }
        }

        /// <summary>
        /// The stub returns success as soon as at least one byte is queued, or with zero bytes once
        /// _readTimeout ms have passed in 20 ms sleeps. The library waits for numBytesToRead bytes
        /// and reports a timeout when fewer come.
        /// </summary>
        public static int HidUart_Read(IntPtr device, byte[] buffer, uint numBytesToRead, ref uint numBytesRead)
        {
            numBytesRead = 0;
            int waited = 0;
            while (true)
            {
                lock (_fromModule)
                {
                    if (device != _opened) return HID_UART_INVALID_HANDLE;
                    if (_fromModule.Count == 0 && _autoRead && Environment.TickCount - _lastRound >= 500)
                    {
                        _lastRound = Environment.TickCount;
                        foreach (string epc in TagFile.Read(SDK))
                        {
                            byte[] epcBytes = TagFile.HexBytes(epc);
                            byte[] pcEpc = new byte[epcBytes.Length + 2];
                            pcEpc[0] = (byte)((epcBytes.Length / 2) << 3);
                            Array.Copy(epcBytes, 0, pcEpc, 2, epcBytes.Length);
                            Send(0x02, 0x22, pcEpc);
                        }
                    }
                    while (_fromModule.Count > 0 && numBytesRead < numBytesToRead)
                    {
                        buffer[numBytesRead++] = _fromModule.Dequeue();
                    }
                }
                if (numBytesRead > 0 || waited >= _readTimeout)
                {
                    return HID_UART_SUCCESS;
                }
                Thread.Sleep(20);
                waited += 20;
            }
        }

        static void Send(byte type, byte code, byte[] payload)
        {
            List<byte> frame = new List<byte> { 0xBB, type, code, (byte)(payload.Length >> 8), (byte)payload.Length };
            frame.AddRange(payload);
            frame.Add(0x7E);
            // CRC-16/CCITT (initial value FFFF) over every byte after the BB preamble.
            int crc = 0xFFFF;
            for (int i = 1; i < frame.Count; i++)
            {
                crc ^= frame[i] << 8;
                for (int bit = 0; bit < 8; bit++)
                {
                    crc = (crc & 0x8000) != 0 ? ((crc << 1) ^ 0x1021) & 0xFFFF : (crc << 1) & 0xFFFF;
                }
            }
            frame.Add((byte)(crc >> 8));
            frame.Add((byte)crc);
            foreach (byte b in frame) _fromModule.Enqueue(b);
        }
    }
}
