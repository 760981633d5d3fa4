/*
 * Each of the seven public methods checks Lite and calls either the Windows declaration directly
 * or the pointer-sized declaration. On the Lite path, int arguments are widened through Dword and
 * results are narrowed back through Int. Both declaration sets bind the same exported functions
 * and differ only in argument and result widths. Reader states and I/O request headers are rebuilt
 * field by field in the wider layouts before the native call. Only the fields the library writes
 * are copied back afterwards.
 */
using System;
using System.Runtime.InteropServices;

namespace SynoLin
{
    /// <summary>
    /// PC/SC (winscard.dll) declarations that ACR122 calls. Every method returns the PC/SC result
    /// code (0 = success). Under Mono on Linux, SynoLin.dll.config maps winscard.dll to pcsc-lite,
    /// whose DWORD and LONG are C longs (8 bytes on 64-bit) and whose ATR buffer is 33 bytes; there
    /// the calls go through the Lite declarations and the values are copied across.
    /// </summary>
    public class ModWinsCard
    {
        /// <summary>
        /// This is the reader state layout every caller of this class fills, whichever path runs,
        /// with 4-byte state and length fields.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        public struct SCARD_READERSTATE
        {
            public string RdrName;
            public IntPtr UserData;
            public int RdrCurrState;
            public int RdrEventState;
            public int ATRLength;
            /// <summary>
            /// The ATR is marshalled inline as a fixed 36-byte block, which is why the Lite path
            /// always hands back a freshly allocated 36-byte array.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
            public byte[] ATRValue;
        }

        /// <summary>
        /// The protocol header for SCardTransmit, with 4-byte fields as winscard.dll expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SCARD_IO_REQUEST
        {
            public int dwProtocol;
            public int cbPciLength;
        }

        /// <summary>
        /// IntPtr fields take the pointer width, which equals the width of C long on the Unix
        /// systems pcsc-lite serves, so each state and length field lines up with the native
        /// structure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        struct LiteReaderState
        {
            public string RdrName;
            public IntPtr UserData;
            public IntPtr RdrCurrState;
            public IntPtr RdrEventState;
            public IntPtr ATRLength;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 33)]
            public byte[] ATRValue;
        }

        /// <summary>
        /// The transmit header in the same pointer-sized layout, used only by LiteTransmit.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        struct LiteIoRequest
        {
            public IntPtr dwProtocol;
            public IntPtr cbPciLength;
        }

        /// <summary>
        /// Evaluated once per process. Any Unix platform ID selects the pointer-sized declarations,
        /// and every other platform uses the Windows ones.
        /// </summary>
        static readonly bool Lite = Environment.OSVersion.Platform == PlatformID.Unix;

        /// <summary>
        /// The value is widened as unsigned, so -1, as used for an infinite timeout, becomes
        /// 0xFFFFFFFF rather than a 64-bit -1.
        /// </summary>
        static IntPtr Dword(int value) { return new IntPtr((long)(uint)value); }
        /// <summary>
        /// Only the low 32 bits are kept, without an overflow check, so a wide code such as
        /// 0x80100001 (2148532225) becomes -2146435071, the same int the Windows declaration
        /// returns.
        /// </summary>
        static int Int(IntPtr value) { return unchecked((int)value.ToInt64()); }

        /// <summary>
        /// The reserved ints are passed pointer-sized on both paths, so only dwScope needs widening
        /// for Lite.
        /// </summary>
        public static int SCardEstablishContext(int dwScope, int pvReserved1, int pvReserved2, ref IntPtr phContext)
        {
            if (Lite) return Int(LiteEstablishContext(Dword(dwScope), (IntPtr)pvReserved1, (IntPtr)pvReserved2, ref phContext));
            return WinEstablishContext(dwScope, (IntPtr)pvReserved1, (IntPtr)pvReserved2, ref phContext);
        }

        /// <summary>
        /// Handles are IntPtr in both declaration sets, so only the result needs narrowing.
        /// </summary>
        public static int SCardReleaseContext(IntPtr hContext)
        {
            return Lite ? Int(LiteReleaseContext(hContext)) : WinReleaseContext(hContext);
        }

        /// <summary>
        /// pcchReaders is in and out: the caller's buffer size goes in, and the size the library
        /// reports replaces it after the call.
        /// </summary>
        public static int SCardListReaders(IntPtr hContext, string mszGroups, byte[] mszReaders, ref int pcchReaders)
        {
            if (!Lite) return WinListReaders(hContext, mszGroups, mszReaders, ref pcchReaders);
            IntPtr length = Dword(pcchReaders);
            int ret = Int(LiteListReaders(hContext, mszGroups, mszReaders, ref length));
            pcchReaders = Int(length);
            return ret;
        }

        /// <summary>
        /// Only the fields the library reads (name, user data and current state) are copied into
        /// fresh Lite entries. After the call, only the fields it writes (event state, ATR length
        /// and ATR bytes) are copied back, so the caller's name and current state are left
        /// untouched.
        /// </summary>
        public static int SCardGetStatusChange(IntPtr hContext, int dwTimeout, SCARD_READERSTATE[] rgReaderStates, int cReaders)
        {
            if (!Lite) return WinGetStatusChange(hContext, dwTimeout, rgReaderStates, cReaders);
            LiteReaderState[] states = new LiteReaderState[cReaders];
            for (int i = 0; i < cReaders; i++)
            {
                states[i].RdrName = rgReaderStates[i].RdrName;
                states[i].UserData = rgReaderStates[i].UserData;
                states[i].RdrCurrState = Dword(rgReaderStates[i].RdrCurrState);
                // Each Lite entry gets its own 33-byte buffer to match the declared ATR size. The
                // caller's ATR bytes are never sent in.
                states[i].ATRValue = new byte[33];
            }
            // cReaders drives both copy loops, so an rgReaderStates array shorter than cReaders
            // throws IndexOutOfRangeException before the native call.
            int ret = Int(LiteGetStatusChange(hContext, Dword(dwTimeout), states, Dword(cReaders)));
            for (int i = 0; i < cReaders; i++)
            {
                rgReaderStates[i].RdrEventState = Int(states[i].RdrEventState);
                rgReaderStates[i].ATRLength = Int(states[i].ATRLength);
                // The 33 returned bytes fill the front of a new 36-byte array, and its last 3
                // bytes stay 0.
                rgReaderStates[i].ATRValue = new byte[36];
                Array.Copy(states[i].ATRValue, rgReaderStates[i].ATRValue, states[i].ATRValue.Length);
            }
            return ret;
        }

        /// <summary>
        /// The active protocol is only an output, so it is received into a zeroed IntPtr and then
        /// narrowed into pdwActiveProtocol.
        /// </summary>
        public static int SCardConnect(IntPtr hContext, string szReader, int dwShareMode, int dwPreferredProtocols, ref IntPtr phCard, ref int pdwActiveProtocol)
        {
            if (!Lite) return WinConnect(hContext, szReader, dwShareMode, dwPreferredProtocols, ref phCard, ref pdwActiveProtocol);
            IntPtr protocol = IntPtr.Zero;
            int ret = Int(LiteConnect(hContext, szReader, Dword(dwShareMode), Dword(dwPreferredProtocols), ref phCard, ref protocol));
            pdwActiveProtocol = Int(protocol);
            return ret;
        }

        public static int SCardDisconnect(IntPtr hCard, int dwDisposition)
        {
            // The disposition is widened like every other DWORD, and the handle passes through
            // unchanged.
            return Lite ? Int(LiteDisconnect(hCard, Dword(dwDisposition))) : WinDisconnect(hCard, dwDisposition);
        }

        public static int SCardTransmit(IntPtr hCard, ref SCARD_IO_REQUEST pioSendPci, byte[] pbSendBuffer, int cbSendLength, ref SCARD_IO_REQUEST pioRecvPci, byte[] pbRecvBuffer, ref int pcbRecvLength)
        {
            if (!Lite) return WinTransmit(hCard, ref pioSendPci, pbSendBuffer, cbSendLength, ref pioRecvPci, pbRecvBuffer, ref pcbRecvLength);
            // Both headers are rebuilt in the wide layout from the caller's 4-byte values.
            LiteIoRequest send = new LiteIoRequest { dwProtocol = Dword(pioSendPci.dwProtocol), cbPciLength = Dword(pioSendPci.cbPciLength) };
            LiteIoRequest recv = new LiteIoRequest { dwProtocol = Dword(pioRecvPci.dwProtocol), cbPciLength = Dword(pioRecvPci.cbPciLength) };
            // pcbRecvLength carries the receive buffer's capacity in and the count of bytes
            // received back out.
            IntPtr length = Dword(pcbRecvLength);
            // pcsc-lite writes its driver's protocol number (0 = T=0, 1 = T=1) into the receive header;
            // it is not copied back, so the header stays as given, as winscard.dll leaves it and as
            // ACR122 needs when it sends with the same structure again.
            int ret = Int(LiteTransmit(hCard, ref send, pbSendBuffer, Dword(cbSendLength), ref recv, pbRecvBuffer, ref length));
            pcbRecvLength = Int(length);
            return ret;
        }

        /// <summary>
        /// These are the 4-byte int declarations. EntryPoint binds each one to the real export, so
        /// the managed names can differ from the Lite set.
        /// </summary>
        [DllImport("winscard.dll", EntryPoint = "SCardEstablishContext")]
        static extern int WinEstablishContext(int dwScope, IntPtr pvReserved1, IntPtr pvReserved2, ref IntPtr phContext);
        [DllImport("winscard.dll", EntryPoint = "SCardReleaseContext")]
        static extern int WinReleaseContext(IntPtr hContext);
        [DllImport("winscard.dll", EntryPoint = "SCardListReaders")]
        static extern int WinListReaders(IntPtr hContext, string mszGroups, byte[] mszReaders, ref int pcchReaders);
        [DllImport("winscard.dll", EntryPoint = "SCardGetStatusChange")]
        static extern int WinGetStatusChange(IntPtr hContext, int dwTimeout, [In, Out] SCARD_READERSTATE[] rgReaderStates, int cReaders);
        [DllImport("winscard.dll", EntryPoint = "SCardConnect")]
        static extern int WinConnect(IntPtr hContext, string szReader, int dwShareMode, int dwPreferredProtocols, ref IntPtr phCard, ref int pdwActiveProtocol);
        [DllImport("winscard.dll", EntryPoint = "SCardDisconnect")]
        static extern int WinDisconnect(IntPtr hCard, int dwDisposition);
        [DllImport("winscard.dll", EntryPoint = "SCardTransmit")]
        static extern int WinTransmit(IntPtr hCard, ref SCARD_IO_REQUEST pioSendPci, byte[] pbSendBuffer, int cbSendLength, ref SCARD_IO_REQUEST pioRecvPci, [Out] byte[] pbRecvBuffer, ref int pcbRecvLength);

        /// <summary>
        /// These are the same exports with every DWORD, LONG and result made pointer-sized. Neither
        /// set is resolved until first called, so only the set that Lite picks is ever bound.
        /// </summary>
        [DllImport("winscard.dll", EntryPoint = "SCardEstablishContext")]
        static extern IntPtr LiteEstablishContext(IntPtr dwScope, IntPtr pvReserved1, IntPtr pvReserved2, ref IntPtr phContext);
        [DllImport("winscard.dll", EntryPoint = "SCardReleaseContext")]
        static extern IntPtr LiteReleaseContext(IntPtr hContext);
        [DllImport("winscard.dll", EntryPoint = "SCardListReaders")]
        static extern IntPtr LiteListReaders(IntPtr hContext, string mszGroups, [Out] byte[] mszReaders, ref IntPtr pcchReaders);
        /// <summary>
        /// [In, Out] makes the marshaller copy the array back, so the event state and ATR reach the
        /// states read after the call.
        /// </summary>
        [DllImport("winscard.dll", EntryPoint = "SCardGetStatusChange")]
        static extern IntPtr LiteGetStatusChange(IntPtr hContext, IntPtr dwTimeout, [In, Out] LiteReaderState[] rgReaderStates, IntPtr cReaders);
        [DllImport("winscard.dll", EntryPoint = "SCardConnect")]
        static extern IntPtr LiteConnect(IntPtr hContext, string szReader, IntPtr dwShareMode, IntPtr dwPreferredProtocols, ref IntPtr phCard, ref IntPtr pdwActiveProtocol);
        [DllImport("winscard.dll", EntryPoint = "SCardDisconnect")]
        static extern IntPtr LiteDisconnect(IntPtr hCard, IntPtr dwDisposition);
        [DllImport("winscard.dll", EntryPoint = "SCardTransmit")]
        static extern IntPtr LiteTransmit(IntPtr hCard, ref LiteIoRequest pioSendPci, byte[] pbSendBuffer, IntPtr cbSendLength, ref LiteIoRequest pioRecvPci, [Out] byte[] pbRecvBuffer, ref IntPtr pcbRecvLength);
    }
}
