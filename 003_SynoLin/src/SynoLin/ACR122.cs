/*
 * Polls a PC/SC smart-card reader on a background thread. It raises events when a reader is found
 * or lost and when a card's identifier is read, optionally turned into an HMAC-MD5 hex string.
 * Start builds the HMAC key and launches liveCheck. Each pass either searches for a reader, by
 * creating a WinSCard context and matching reader names, or, once one is held in _readerName,
 * sends the get-UID command to a card if one is present. _readerName doubles as the connected
 * flag: empty means no reader and no live context. WriteNDEF shares hContext, readerState and the
 * response buffer with the polling thread and takes _lock so the two never talk to the card at
 * once.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.Threading;
using FenbeLor;

namespace SynoLin
{
    public class ACR122
    {

        /// <summary>
        /// Raised on the polling thread while _lock is held, so polling pauses until the handlers
        /// return.
        /// </summary>
        public event DorlatixHandyEventHandler FindTag;
        /// <summary>
        /// Connected is raised only from the polling thread; Disconnected comes from the polling
        /// thread on reader loss, or from the caller's thread in Stop.
        /// </summary>
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        private Thread _liveCheckThread;
        /// <summary>
        /// Set by Stop and checked once per pass; volatile so the polling thread sees the write
        /// without a lock.
        /// </summary>
        private volatile bool _liveThreadStop;

        /// <summary>
        /// Only consulted when it equals the first name tested in liveCheck; any other value leaves
        /// matching to the fixed substring tests.
        /// </summary>
        string _readerKeyWord = "";
        /// <summary>
        /// Name of the matched reader; empty means no reader is held and no context is kept open.
        /// </summary>
        string _readerName = "";
        /// <summary>
        /// Shared with WriteNDEF; in liveCheck the value left after the card exchange decides
        /// whether the reader counts as lost.
        /// </summary>
        int retCode;//戻り値コード格納用
        /// <summary>
        /// A new WinSCard context is made for each search and released when no reader matches, on
        /// reader loss, in Stop or in Dispose.
        /// </summary>
        IntPtr hContext;
        IntPtr hCard;
        int Protocol;
        /// <summary>
        /// One-element array for SCardGetStatusChange; besides the reader state it carries the
        /// card's ATR, which WriteNDEF later checks.
        /// </summary>
        ModWinsCard.SCARD_READERSTATE[] readerState = new ModWinsCard.SCARD_READERSTATE[1];

        /// <summary>
        /// 送信データ格納用
        /// </summary>
        byte[] _sendData = new byte[5];

        /// <summary>
        /// 受信データ
        /// </summary>
        byte[] _responseData = new byte[2 + 256 + 2 + 1];

        /// <summary>
        /// Passed as both the send and the receive header; dwProtocol is refreshed after every
        /// connect from the protocol SCardConnect returns.
        /// </summary>
        ModWinsCard.SCARD_IO_REQUEST ioRequest;

        /// <summary>
        /// Builds FF CA 00 00 00, the PC/SC pseudo-APDU that asks the reader for the card's UID;
        /// the final 00 asks for the full length.
        /// </summary>
        public ACR122(string readerKeyWord)
        {
            _readerKeyWord = readerKeyWord;
            _readerName = "";
            //送信データ
            //FFCA000000
            _sendData[0] = 0xFF;
            _sendData[1] = 0xCA;
            _sendData[2] = 0x00;
            _sendData[3] = 0x00;
            _sendData[4] = 0x00;
        }

        /// <summary>
        /// Created in Start from the ASCII bytes of the key.
        /// </summary>
        HMACMD5 hmacmd5;
        bool _hash;
        string _hashKey;
        object _lock = new object();
        /// <summary>
        /// Reads hashKey.Length first, so a null key throws here. Calling Start while running
        /// replaces the hash settings but starts no second thread.
        /// </summary>
        public void Start(bool hash, string hashKey)
        {
            _hash = hash;
            _hashKey = hashKey;
            // An empty key falls back to a fixed built-in key, so hashing still happens whenever
            // hash is true.
            if (_hashKey.Length>0)
            {
                hmacmd5 = new HMACMD5(Encoding.ASCII.GetBytes(_hashKey));
            }
            else
            {
                hmacmd5 = new HMACMD5(Encoding.ASCII.GetBytes("HASH_KEY_PLACEHOLDER"));
            }
            if (_liveCheckThread == null)
            {
                _readTime = DateTime.Now;
                _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                // Background so a running poll never keeps the process alive.
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Join blocks the caller until the current pass ends, which can take a couple of seconds
        /// because every pass ends in a sleep.
        /// </summary>
        public void Stop()
        {
            if (_liveCheckThread != null)
            {
                _liveThreadStop = true;
                _liveCheckThread.Join();
                _liveCheckThread = null;
                // A context is kept only while a reader name is held, so release and Disconnected
                // happen only then.
                if (!_readerName.Equals(""))
                {
                    _readerName = "";
                    ModWinsCard.SCardReleaseContext(hContext);
                    if (Disconnected != null) Disconnected(this, null);
                }
            }
        }

        /// <summary>
        /// Releases the context only; it does not stop the polling thread or raise Disconnected.
        /// </summary>
        public void Dispose()
        {
            if (!_readerName.Equals(""))
            {
                ModWinsCard.SCardReleaseContext(hContext);
            }
        }

        /// <summary>
        /// Time of the last newly reported identifier; used to forget lastTagid once no card has
        /// been read for over 2 s.
        /// </summary>
        DateTime _readTime;
        /// <summary>
        /// Each pass either searches for a reader or polls the held one, then sleeps 2000 ms
        /// without a reader or 300 ms with one.
        /// </summary>
        private void liveCheck()
        {
            byte[] hash;
            string currentTagId;
            // Thread-local memory of the last reported identifier; it suppresses repeat FindTag
            // events for a card that stays on the reader.
            string lastTagid = "";
            int GetDataLen, i;
            int len = 0;
            string _tmpString = "";
            while (!_liveThreadStop)
            {
                try
                {
                        bool flag = false;
                        if (_readerName.Equals(""))
                        {
                            //接続成功時
                            //デバイスは1つだけとしています
                            try
                            {
                                // A context that finds no match is released below, so a failed
                                // search leaves no context open.
                                retCode = ModWinsCard.SCardEstablishContext(0, 0, 0, ref hContext);
                                if (retCode == 0)
                                {
                                    // The first call with a null buffer only reports the byte
                                    // length of the reader list; the second fills a buffer of that
                                    // size.
                                    retCode = ModWinsCard.SCardListReaders(hContext, null, null, ref len);
                                    if (retCode == 0)
                                    {
                                        byte[] ReadData = new byte[len];
                                        retCode = ModWinsCard.SCardListReaders(hContext, null, ReadData, ref len);
                                        if (retCode == 0)
                                        {
                                            _tmpString = "";
                                            i = 0;
                                            // The list is a run of NUL-terminated names ending in
                                            // an extra NUL. The inner loop copies one name, the
                                            // i++ below steps over its terminator, and the outer
                                            // test stops at the final NUL.
                                            while (ReadData[i] != 0x00)
                                            {
                                                while (ReadData[i] != 0x00)
                                                {
                                                    _tmpString += ((Char)ReadData[i]).ToString();
                                                    i++;
                                                }
                                                // The first listed name that passes any of these
                                                // tests wins and ends the scan; a failing name is
                                                // cleared so the next one starts empty. Two tests
                                                // check the "PICC" substring in opposite ways, so
                                                // the same name can pass one and fail the other.
                                                if (_readerKeyWord == "PaSoRi" && _tmpString.IndexOf("PaSoRi") != -1)
                                                {
                                                    _readerName = _tmpString;
                                                    if (Connected != null) Connected(this, null);
                                                    break;
                                                }
                                                else if (_tmpString.IndexOf("ACR122") != -1 && _tmpString.IndexOf("PICC") == -1)
                                                {
                                                    _readerName = _tmpString;
                                                    if (Connected != null) Connected(this, null);
                                                    break;
                                                }
                                                else if (_tmpString.IndexOf("ACR1251") != -1 && _tmpString.IndexOf("PICC") != -1)
                                                {
                                                    _readerName = _tmpString;
                                                    if (Connected != null) Connected(this, null);
                                                    break;
                                                }
                                                else if ((_tmpString.IndexOf("CIR215") != -1 || _tmpString.IndexOf("CIR315") != -1 || _tmpString.IndexOf("CIR415") != -1))
                                                {
                                                    _readerName = _tmpString;
                                                    if (Connected != null) Connected(this, null);
                                                    break;
                                                }
                                                else
                                                {
                                                    _tmpString = "";
                                                }
                                                i++;
                                            }
                                        }
                                    }
                                    // No match, or a failed list call, leaves _readerName empty,
                                    // so the context is released and the next search 2 s later
                                    // starts over.
                                    if (_readerName.Equals(""))
                                    {
                                        ModWinsCard.SCardReleaseContext(hContext);
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            // Held for the whole card exchange so WriteNDEF cannot connect to the
                            // card mid-poll.
                            lock (_lock)
                            {
                                //非接触Type ACR122接続の場合
                                //カードに送るコマンド
                                //FFCA000000
                                readerState[0].RdrName = _readerName;
                                // Current state 0 (unaware) with a zero timeout makes
                                // SCardGetStatusChange return at once with the reader's present
                                // state instead of waiting for a change.
                                readerState[0].RdrCurrState = 0;

                                retCode = ModWinsCard.SCardGetStatusChange(hContext, 0, readerState, 1);
                                    if (retCode == 0)
                                    {
                                        // 0x20 is the WinSCard card-present state bit; with no
                                        // card the pass skips to the loss and reset checks.
                                        if ((readerState[0].RdrEventState & 0x00020) != 0)
                                        {
                                            // Share mode 2 is shared, and protocol mask 3 allows
                                            // T=0 or T=1; the chosen protocol comes back in
                                            // Protocol.
                                            retCode = ModWinsCard.SCardConnect(hContext, _readerName, 0x02, 0x03, ref hCard, ref Protocol);
                                            if (retCode == 0)
                                            {
                                                ioRequest.dwProtocol = Protocol;
                                                // 8 is the size of the two 4-byte fields of
                                                // SCARD_IO_REQUEST.
                                                ioRequest.cbPciLength = 8;
                                                // In: the reply capacity offered; out: the number of
                                                // bytes actually received.
                                                GetDataLen = 2 + 256 + 2;
                                                //カードにコマンド送信
                                                retCode = ModWinsCard.SCardTransmit(hCard, ref ioRequest, _sendData, 5, ref ioRequest, _responseData, ref GetDataLen);
                                                if (retCode == 0)
                                                {
                                                    // A reply ends in a status word, and 90 00 means
                                                    // success. More than two bytes means an identifier
                                                    // is present. Example: a 6-byte reply xx xx xx xx 90
                                                    // 00 leaves a 4-byte UID.
                                                    if (GetDataLen > 2 && _responseData[GetDataLen - 2] == 0x90 && _responseData[GetDataLen - 1] == 0x00)
                                                    {
                                                        flag = true;
                                                        GetDataLen = GetDataLen - 2;
                                                        byte[] _selectedBarr = new byte[GetDataLen];
                                                        Array.Copy(_responseData, 0, _selectedBarr, 0, GetDataLen);
                                                        // Hashed identifiers are 16 bytes, so they print as
                                                        // 32 hex characters; raw UIDs keep the card's own
                                                        // length.
                                                        if (_hash)
                                                        {
                                                            hash = hmacmd5.ComputeHash(_selectedBarr);
                                                        }
                                                        else
                                                        {
                                                            hash = _selectedBarr;
                                                        }
                                                        // Hex without separators, e.g. bytes 04 A1 2B FF
                                                        // become "04A12BFF".
                                                        currentTagId = BitConverter.ToString(hash).ToUpper().Replace("-", "");
                                                        // The same identifier as last time means the card is
                                                        // still on the reader, so no event is raised and
                                                        // _readTime stays put.
                                                        if (!currentTagId.Equals(lastTagid))
                                                        {
                                                            _readTime = DateTime.Now;
                                                            lastTagid = currentTagId;
                                                            if (FindTag != null)
                                                            {
                                                                FindTag(this, new DorlatixHandyEventArgs(lastTagid));
                                                            }

                                                        }
                                                    }
                                                }

                                                // The card is disconnected after every read, so each
                                                // pass connects again; the 1500 ms pause slows
                                                // polling after each successful connect.
                                                retCode = ModWinsCard.SCardDisconnect(hCard, 0);
                                                Thread.Sleep(1500);
                                            }
                                            else
                                            {
                                                // A failed connect, such as a card removed between
                                                // the status check and here, does not count as
                                                // losing the reader.
                                                retCode = 0;
                                            }
                                        }
                                    }
                                    // retCode holds the status-change result or, after a connect,
                                    // the disconnect result, which replaces the transmit result.
                                    // Any non-zero value drops the reader, so the next pass
                                    // searches again.
                                    if (retCode != 0)
                                    {
                                        ModWinsCard.SCardReleaseContext(hContext);
                                        _readerName = "";
                                        if (Disconnected != null) Disconnected(this, null);
                                    }
                                    // flag is set only by a successful read. Example: a card first
                                    // read at t=0 and removed at t=5 s gives a no-read pass where
                                    // 5000 > 2000, so lastTagid is cleared and the card raises
                                    // FindTag again when it returns. Removed at t=1 s, it stays
                                    // suppressed until t>2 s.
                                    if (!flag)
                                    {
                                        if ((DateTime.Now - _readTime).TotalMilliseconds > 2000)
                                        {
                                            lastTagid = "";
                                        }
                                    }
                            }
                        }
                }
                catch
                {
                    // Any unexpected error forgets the last identifier and waits 1.5 s before the
                    // usual sleep.
                    lastTagid = "";
                    Thread.Sleep(1500);
                }
                if (_readerName.Equals(""))
                {
                    Thread.Sleep(2000);
                }
                else
                {
                    Thread.Sleep(300);
                }
            }
        }

        /// <summary>
        /// Writes ndef as one URI record in NDEF TLV form to the card on the held reader, from
        /// block 4 on. It then sets the capability container and optionally the lock bytes. It
        /// throws when the ATR check fails, the tag is locked, no card answers or a write fails.
        /// </summary>
        public void WriteNDEF(string ndef, bool doLock)
        {
            // Reply capacity for the first read; after each transmit it holds the received length
            // and becomes the next capacity.
            int GetDataLen = 20;

            // Relies on readerState as last filled by the polling thread. The ATR bytes seven and
            // six from the end must read 0 and 3, or nothing is sent.
            if (readerState[0].ATRValue[readerState[0].ATRLength - 7] != 0 || readerState[0].ATRValue[readerState[0].ATRLength - 6] != 3)
            {
                throw new System.Exception("Mifare UltraLightのみの対応です。");
            }
            byte[] initializeData = new byte[2];
            // ASCII encoding turns non-ASCII characters into '?'. The length fields below are
            // single bytes, so the layout fits only text of up to 250 bytes.
            byte[] textData = System.Text.Encoding.ASCII.GetBytes(ndef);
            byte[] totalTextData = new byte[textData.Length + 8];
            // Layout: 03 (NDEF TLV), TLV length, record header D1, type length 1, payload length,
            // type 'U', URI prefix code 0, the text, then the FE terminator. Example: "abc" gives
            // 03 08 D1 01 04 55 00 61 62 63 FE, 11 bytes. 08 counts the bytes between it and FE,
            // and 04 is the prefix byte plus the text.
            totalTextData[0] = 0x03;
            totalTextData[1] = (byte) (textData.Length + 5);
            totalTextData[2] = 0xD1;
            totalTextData[3] = 0x01;
            totalTextData[4] = (byte) (textData.Length + 1);
            totalTextData[5] = 0x55;
            totalTextData[6] = 0x00;
            textData.CopyTo(totalTextData, 7);
            totalTextData[totalTextData.Length - 1] = 0xFE;

            // FF D6 is the PC/SC update-binary command: byte 3 is the block, byte 4 the data
            // length, and the four data bytes follow.
            byte[] _commandData = new byte[9];
            _commandData[0] = 0xFF;
            _commandData[1] = 0xD6;
            _commandData[2] = 0x00;
            _commandData[3] = 0x04; //書込みブロック
            _commandData[4] = 0x04; //書込みバイト数

            lock (_lock)
            {
                readerState[0].RdrName = _readerName;
                readerState[0].RdrCurrState = 0;
            // Connecting inside _lock keeps the polling thread from connecting or disconnecting
            // mid-write.
            retCode = ModWinsCard.SCardConnect(hContext, _readerName, 0x02, 0x03, ref hCard, ref Protocol);
            if (retCode == 0)
            {

                try
                {
                    ioRequest.dwProtocol = Protocol;
                    ioRequest.cbPciLength = 8;
                    // Turned into FF B0 00 02 04, a read of 4 bytes from block 2; only the first 5
                    // bytes are sent.
                    _commandData[1] = 0xB0;
                    _commandData[3] = 0x02;
                    //INFOを取得
                    retCode = ModWinsCard.SCardTransmit(hCard, ref ioRequest, _commandData, 5, ref ioRequest, _responseData, ref GetDataLen);
                    if (retCode == 0)
                    {
                        if (GetDataLen > 2 && _responseData[GetDataLen - 2] == 0x90 && _responseData[GetDataLen - 1] == 0x00)
                        {

                            // A non-zero third byte of block 2 means lock bits are already set, so
                            // the write is refused.
                            if (_responseData[2] != 0)
                            {
                                throw new System.Exception("ロックされています。");
                            }
                            // A block 2 write replaces all four bytes, so the first two are kept
                            // and written back unchanged if the tag is locked below.
                            initializeData[0] = _responseData[0];
                            initializeData[1] = _responseData[1];
                            _commandData[1] = 0xD6;
                            _commandData[4] = 0x04; //書込みバイト数
                            //タグに書込み
                            for (int i = 0; i <= (totalTextData.Length - 1) / 4; i++)
                            {
                                // One 4-byte block per pass from block 4, zero-padded past the
                                // end. Example: 11 bytes give (11-1)/4 = 2, so blocks 4, 5 and 6,
                                // the last holding 3 bytes and one 0.
                                _commandData[3] = (byte) (0x04 + i);
                                _commandData[5] = totalTextData[i * 4];
                                if (i * 4 + 1 > totalTextData.Length - 1)
                                {
                                        _commandData[6] = 0;
                                }
                                else
                                {
                                    _commandData[6] = totalTextData[i * 4 + 1];
                                }
                                if (i * 4 + 2 > totalTextData.Length - 1)
                                {
                                        _commandData[7] = 0;
                                }
                                else
                                {
                                    _commandData[7] = totalTextData[i * 4 + 2];
                                }
                                if (i * 4 + 3 > totalTextData.Length - 1)
                                {
                                        _commandData[8] = 0;
                                }
                                else
                                {
                                    _commandData[8] = totalTextData[i * 4 + 3];
                                }
                                // Each write must return exactly the 2-byte status 90 00; anything
                                // else stops part-way and throws, leaving earlier blocks written.
                                retCode = ModWinsCard.SCardTransmit(hCard, ref ioRequest, _commandData, 9, ref ioRequest, _responseData, ref GetDataLen);
                                if (retCode != 0 || GetDataLen != 2 || _responseData[GetDataLen - 2] != 0x90 || _responseData[GetDataLen - 1] != 0x00)
                                {
                                    throw new System.Exception("書込に失敗しました。");
                                }
                            }
                            // Capability container in block 3, written after the data: magic E1,
                            // version 1.0, data size 06 (48 bytes), then access 0F for read-only
                            // or 00 for read-write.
                            _commandData[3] = 0x03;
                            _commandData[5] = 0xE1;
                            _commandData[6] = 0x10;
                            _commandData[7] = 0x06;
                            if (doLock)
                            {
                                    _commandData[8] = 0x0F;
                            }
                            else
                            {
                                _commandData[8] = 0x00;
                            }
                            retCode = ModWinsCard.SCardTransmit(hCard, ref ioRequest, _commandData, 9, ref ioRequest, _responseData, ref GetDataLen);
                            if (retCode != 0 || GetDataLen != 2 || _responseData[GetDataLen - 2] != 0x90 || _responseData[GetDataLen - 1] != 0x00)
                            {
                                throw new System.Exception("書込に失敗しました。");
                            }
                            // Runs last so the data and container writes go through before the
                            // lock bits take effect.
                            if (doLock)
                            {
                                _commandData[3] = 0x02;
                                _commandData[5] = initializeData[0];
                                _commandData[6] = initializeData[1];
                                _commandData[7] = 0xF8;
                                _commandData[8] = 0xFF;
                                //ブロックを1つのみロックしております
                                //読取専用化は０バイト目の上位ニブルのところそれをone-wayにするのは1バイト目下位2ビットです 
                                retCode = ModWinsCard.SCardTransmit(hCard, ref ioRequest, _commandData, 9, ref ioRequest, _responseData, ref GetDataLen);
                                if (retCode != 0 || GetDataLen != 2 || _responseData[GetDataLen - 2] != 0x90 || _responseData[GetDataLen - 1] != 0x00)
                                {
                                    throw new System.Exception("書込に失敗しました。");
                                }
                            }

                        }
                    }
                }
                catch (System.Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    // Runs whether the write succeeded or threw, so the polling thread can connect
                    // again on its next pass.
                    retCode = ModWinsCard.SCardDisconnect(hCard, 0);
                }
            }
            else
            {
                // A failed connect is reported as a missing card.
                throw new System.Exception("カードがありません。");
            }
            }
        }
    }
}
