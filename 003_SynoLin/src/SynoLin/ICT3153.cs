/*
 * Polls a card reader through TOKINLib on a background thread. It raises Connected when the device
 * opens, Disconnected when polling fails or Stop closes it, and FindTag for each new identifier
 * string the library returns. The loop creates the library object on its first pass and tries to
 * open it on later passes, so a device attached later is picked up. WriteNDEF writes an NDEF URI
 * record through the same object under _lock, which the polling step also takes, so a write and a
 * poll never overlap; it needs the object the loop created.
 */
using System;
using System.Text;
using System.Threading;
using FenbeLor;

namespace SynoLin
{
    public class ICT3153
    {
        public event DorlatixHandyEventHandler FindTag;
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        TOKINLib _reader;
        /// <summary>
        /// True only while the device is open: set by Open and cleared when polling throws.
        /// </summary>
        bool _opened;
        object _lock = new object();
        public ICT3153()
        {
        }

        public void Start()
        {
            if (_liveCheckThread == null)
            {
                _readTime = DateTime.Now;
                _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Closes the device and raises Disconnected only if it was open when the thread ended.
        /// </summary>
        public void Stop()
        {
            if (_liveCheckThread != null)
            {
                _liveThreadStop = true;
                _liveCheckThread.Join();
                _liveCheckThread = null;
                if (_opened)
                {
                    _reader.Close();
                    if (Disconnected != null) Disconnected(this, null);
                }
            }
        }

        public void Dispose()
        {
        }

        DateTime _readTime;
        private void liveCheck()
        {
            string currentTagId = "";
            string lastTagid = "";
            while (!_liveThreadStop)
            {
                // The first pass only constructs the reader and sleeps 2 s; opening starts on the
                // next pass.
                if (_reader == null)
                {
                    _reader = new TOKINLib();
                }
                else
                {
                    try
                    {
                        if (!_opened)
                        {
                            // Open is retried each pass, 2 s apart, until it succeeds; Reset runs
                            // once per successful open.
                            _opened = _reader.Open();
                            if (_opened)
                            {
                                _reader.Reset();
                                if (Connected != null) Connected(this, null);
                            }
                        }
                    }
                    catch
                    {
                    }
                    if (_opened)
                    {
                        lock (_lock)
                        {
                            try
                            {
                                currentTagId = _reader.Polling();
                            }
                            catch
                            {
                                // A polling error counts as losing the device: it is closed here
                                // and reopened on a later pass.
                                if (Disconnected != null) Disconnected(this, null);
                                _reader.Close();
                                _opened = false;
                            }

                            // An empty result raises nothing, and neither does the same identifier
                            // twice in a row.
                            if (!currentTagId.Equals(lastTagid) && currentTagId.Length > 0)
                            {
                                _readTime = DateTime.Now;
                                lastTagid = currentTagId;
                                if (FindTag != null)
                                {
                                    FindTag(this, new DorlatixHandyEventArgs(lastTagid));
                                }

                            }
                            // Checked on every pass whether or not a card was read, so a card left
                            // on the reader is forgotten 2 s after it was first reported and
                            // raised again on the next poll, roughly every two seconds.
                            if ((DateTime.Now - _readTime).TotalMilliseconds > 2000)
                            {
                                lastTagid = "";
                            }
                        }
                    }
                }
                // 2 s between open attempts, 200 ms between polls once open.
                if (!_opened)
                {
                    Thread.Sleep(2000);
                }
                else
                {
                    Thread.Sleep(200);
                }
            }
        }


        /// <summary>
        /// Uses the same byte layout and block order as ACR122.WriteNDEF: read block 2, write the
        /// TLV from block 4 on, write the capability container to block 3, then optionally the lock
        /// bytes in block 2. Throws when the read returns null, the tag is locked or any block
        /// write fails, possibly after earlier blocks were written.
        /// </summary>
        public void WriteNDEF(string ndef, bool doLock)
        {
            byte[] initializeData = new byte[2];
            byte[] textData = System.Text.Encoding.ASCII.GetBytes(ndef);
            byte[] totalTextData = new byte[textData.Length + 8];
            totalTextData[0] = 0x03;
            totalTextData[1] = (byte)(textData.Length + 5);
            totalTextData[2] = 0xD1;
            totalTextData[3] = 0x01;
            totalTextData[4] = (byte)(textData.Length + 1);
            totalTextData[5] = 0x55;
            totalTextData[6] = 0x00;
            textData.CopyTo(totalTextData, 7);
            totalTextData[totalTextData.Length - 1] = 0xFE;
            byte[] dataBloack = new byte[4];
            lock (_lock)
            {
                // A null result is reported as no card present.
                byte[] ret = _reader.ReadBlock(2);
                if (ret != null)
                {
                    // A non-zero byte 2 means lock bits are already set. Bytes 0 and 1 are kept so
                    // the lock write below rewrites them unchanged.
                    if (ret[2] != 0)
                    {
                        throw new System.Exception("ロックされています。");
                    }
                    initializeData[0] = ret[0];
                    initializeData[1] = ret[1];

                    // Example: the 11-byte layout for "abc" writes blocks 4, 5 and 6, padding the
                    // last with a 0.
                    for (int i = 0; i <= (totalTextData.Length - 1) / 4; i++)
                    {
                        dataBloack[0] = totalTextData[i * 4];
                        if (i * 4 + 1 > totalTextData.Length - 1)
                        {
                            dataBloack[1] = 0;
                        }
                        else
                        {
                            dataBloack[1] = totalTextData[i * 4 + 1];
                        }
                        if (i * 4 + 2 > totalTextData.Length - 1)
                        {
                            dataBloack[2] = 0;
                        }
                        else
                        {
                            dataBloack[2] = totalTextData[i * 4 + 2];
                        }
                        if (i * 4 + 3 > totalTextData.Length - 1)
                        {
                            dataBloack[3] = 0;
                        }
                        else
                        {
                            dataBloack[3] = totalTextData[i * 4 + 3];
                        }

                        if (!_reader.WriteBlock(4+i, dataBloack))
                        {
                            throw new System.Exception("書込に失敗しました。");
                        }
                    }
                    // Capability container E1 10 06, with access byte 0F when locking or 00
                    // otherwise; written after the data blocks.
                    dataBloack[0] = 0xE1;
                    dataBloack[1] = 0x10;
                    dataBloack[2] = 0x06;
                    if (doLock)
                    {
                        dataBloack[3] = 0x0F;
                    }
                    else
                    {
                        dataBloack[3] = 0x00;
                    }
                    if (!_reader.WriteBlock(3, dataBloack))
                    {
                        throw new System.Exception("書込に失敗しました。");
                    }
                    if (doLock)
                    {
                        dataBloack[0] = initializeData[0];
                        dataBloack[1] = initializeData[1];
                        dataBloack[2] = 0xF8;
                        dataBloack[3] = 0xFF;
                        //ブロックを1つのみロックしております
                        //読取専用化は０バイト目の上位ニブルのところそれをone-wayにするのは1バイト目下位2ビットです 
                        if (!_reader.WriteBlock(2, dataBloack))
                        {
                            throw new System.Exception("書込に失敗しました。");
                        }
                    }

                }
                else
                {
                    throw new System.Exception("カードがありません。");
                }
            }
        }
    }
}
