/*
 * Polls a reader through the Felica library on a background thread and raises FindTag with each
 * newly seen card IDm as hex, optionally passed through HMAC-MD5 first. Start raises Connected at
 * once without checking for a device, and Stop raises Disconnected every time, so neither event
 * tracks the device itself. Dispose releases the Felica object.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.Threading;
using Felica;
using System.IO.Ports;
using FenbeLor;

namespace SynoLin
{
    public class FeliCaReader
    {
        private Felica.Felica _felica;

        public event DorlatixHandyEventHandler FindTag;
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        public FeliCaReader()
        {
            try
            {
                _felica = new Felica.Felica();
            }
            catch
            {
            }
        }

        HMACMD5 hmacmd5;
        bool _hash;
        string _hashKey;
        /// <summary>
        /// An empty hashKey falls back to a fixed built-in key; a null one throws before the thread
        /// starts. An exception from a Connected handler is swallowed and skips starting the
        /// thread.
        /// </summary>
        public void Start(bool hash, string hashKey)
        {
            _hash = hash;
            _hashKey = hashKey;
            if (_hashKey.Length > 0)
            {
                hmacmd5 = new HMACMD5(Encoding.ASCII.GetBytes(_hashKey));
            }
            else
            {
                hmacmd5 = new HMACMD5(Encoding.ASCII.GetBytes("HASH_KEY_PLACEHOLDER"));
            }
            try
            {
                if (Connected != null) Connected(this, new EventArgs());
                if (_liveCheckThread == null)
                {
                    _readTime = DateTime.Now;
                    _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                    _liveCheckThread.IsBackground = true;
                    _liveThreadStop = false;
                    _liveCheckThread.Start();
                }
            }
            catch
            {
            }
        }

        public void Stop()
        {
            if (_liveCheckThread != null)
            {
                _liveThreadStop = true;
                _liveCheckThread.Join();
                _liveCheckThread = null;
            }
            // Raised even when no thread was running.
            if (Disconnected != null) Disconnected(this, new EventArgs());
        }

        public void Dispose()
        {
            if (_felica != null) _felica.Dispose();
            _felica = null;
        }

        DateTime _readTime;
        /// <summary>
        /// Each pass polls once and sleeps 300 ms, plus 1500 ms after an error. A repeated IDm
        /// raises nothing. Once a poll finds no card and the last new read is over 2 s old,
        /// lastTagid is cleared, so the same card is reported again when it returns.
        /// </summary>
        private void liveCheck()
        {
            byte[] hash;
            string currentTagId;
            string lastTagid = "";
            while (!_liveThreadStop)
            {
                try
                {
                    // Made again here when the constructor or an earlier pass found no reader.
                    if (_felica == null) _felica = new Felica.Felica();
                    if (_felica.Polling())
                    {
                        if (_hash)
                        {
                            // IDm() is read only after Polling succeeds; hashed output is 16
                            // bytes, printed as 32 hex characters.
                            hash = hmacmd5.ComputeHash(_felica.IDm());
                        }
                        else
                        {
                            hash = _felica.IDm();
                        }

                        currentTagId = BitConverter.ToString(hash).ToUpper().Replace("-", "");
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
                    else
                    {
                        if ((DateTime.Now - _readTime).TotalMilliseconds > 2000)
                        {
                            lastTagid = "";
                        }
                    }
                }
                catch
                {
                    // Any error from creating or polling forgets the last ID and backs off 1.5 s.
                    lastTagid = "";
                    Thread.Sleep(1500);
                }
                Thread.Sleep(300);
            }
        }
    }
}
