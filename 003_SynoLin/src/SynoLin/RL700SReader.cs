/*
 * Polls an RL700S device on a background thread and raises FindTag with each new UID string from
 * GetUID. Start replaces any previous device object, raises Connected if the new one is created,
 * and starts the thread once. Stop joins the thread, disposes the device and raises Disconnected
 * every time.
 */
using System;
using System.Threading;
using System.IO.Ports;
using FenbeLor;
using RL700S;
using System.Text;
using System.Security.Cryptography;

namespace SynoLin
{
    public class RL700SReader
    {
        private RL700S.RL700S _rl700s;

        public event DorlatixHandyEventHandler FindTag;
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        public RL700SReader()
        {
        }
        HMACMD5 hmacmd5;
        bool _hash;
        string _hashKey;
        /// <summary>
        /// If creating the device throws, Connected is not raised, no thread starts and _rl700s is
        /// left null. An empty hashKey uses a fixed built-in key, and a null one throws.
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
                // Disposes the previous instance, so calling Start again reconnects while an
                // existing thread keeps running.
                if (_rl700s != null) _rl700s.Dispose();
                _rl700s = new RL700S.RL700S();
                if (Connected != null) Connected(this, new EventArgs());
                if (_liveCheckThread == null)
                {
                    _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                    _liveCheckThread.IsBackground = true;
                    _liveThreadStop = false;
                    _liveCheckThread.Start();
                }
            }
            catch
            {
                _rl700s = null;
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
            if (_rl700s!=null) _rl700s.Dispose();
            _rl700s = null;
            if (Disconnected != null) Disconnected(this, new EventArgs());
        }

        /// <summary>
        /// One GetUID call per pass with a 300 ms pause. Errors, including those from a null
        /// device, are swallowed and reset lastTagid.
        /// </summary>
        private void liveCheck()
        {
            string currentTagId;
            string lastTagid = "";
            while (!_liveThreadStop)
            {
                try
                {
                    currentTagId = _rl700s.GetUID();
                    // An empty UID clears lastTagid at once, so lifting and replacing the same
                    // card is reported again; there is no 2 s grace here.
                    if (!string.Empty.Equals(currentTagId))
                    {
                        if (!currentTagId.Equals(lastTagid))
                        {
                            lastTagid = currentTagId;
                            if (FindTag != null)
                            {
                                FindTag(this, new DorlatixHandyEventArgs(lastTagid));
                            }
                            // After a new UID the loop waits an extra second, 1.3 s in all, before
                            // polling again.
                            Thread.Sleep(1000);
                        }
                    }
                    else
                    {
                        lastTagid = "";
                    }
                }
                catch
                {
                    lastTagid = "";
                }
                Thread.Sleep(300);
            }
        }
    }
}
