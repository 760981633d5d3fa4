/*
 * Start stores the connection settings and runs liveCheck on a background thread. Once a second,
 * under _lock, liveCheck connects if not connected, applies the settings and starts the reader,
 * then ages out old tag entries. Tag reports arrive on the reader's report thread and take the
 * same lock before updating _tagList. ConnectionLost clears _connected under the lock, so the next
 * pass reconnects. Stop ends the loop first, then stops and disconnects the reader outside the
 * lock.
 */
using Impinj.OctaneSdk;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace SynoLin
{
    /// <summary>
    /// Network gate reader driven through Impinj.OctaneSdk. liveCheck connects, applies the
    /// settings and starts the reader, and drops tags unseen for 3 s so they report again.
    /// </summary>
    public class Revolution : HandyClass
    {
        // The four channels the frequency check boxes select, in MHz.
        static readonly double[] FREQUENCIES = { 916.8, 918.0, 919.2, 920.4 };
        // The reader mode and search mode lists of the settings dialog, by index.
        static readonly ReaderMode[] READER_MODES = { ReaderMode.MaxThroughput, ReaderMode.Hybrid, ReaderMode.DenseReaderM4, ReaderMode.DenseReaderM8, ReaderMode.MaxMiller, ReaderMode.DenseReaderM4Two, ReaderMode.AutoSetDenseReader };
        /// <summary>
        /// Indexes are clamped to the ends of these lists in liveCheck: -1 selects the first entry
        /// and 9 the last.
        /// </summary>
        static readonly SearchMode[] SEARCH_MODES = { SearchMode.ReaderSelected, SearchMode.SingleTarget, SearchMode.DualTarget, SearchMode.TagFocus };

        /// <summary>
        /// A single reader object serves the whole instance. Its two handlers are attached once
        /// here and stay attached across every reconnect.
        /// </summary>
        ImpinjReader _reader;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        /// <summary>
        /// Set true only by liveCheck after a successful start, and cleared by ConnectionLost and
        /// Stop, each under _lock.
        /// </summary>
        volatile bool _connected;

        /// <summary>
        /// Maps each EPC hex string to the TickCount of its last report, and is shared by the
        /// report handler and liveCheck under _lock.
        /// </summary>
        Hashtable _tagList = new Hashtable();
        object _lock = new object();

        string _ipaddress;
        int _pow;
        int _readerMode;
        int _searchMode;
        int _session;
        int _tagPopulation;
        bool[] _freq;

        public Revolution()
        {
            _reader = new ImpinjReader();
            _reader.TagsReported += _reader_TagsReported;
            _reader.ConnectionLost += _reader_ConnectionLost;
        }

        /// <summary>
        /// The port-based entry points of HandyClass do nothing here. Reading starts only through
        /// the overload that takes an address.
        /// </summary>
        public override void Start(int port)
        {
        }

        public override void SendData(string data)
        {
        }

        public override void SendIndex(int index)
        {
        }

        /// <summary>
        /// A call made while the loop thread still exists returns without storing the new settings,
        /// so Stop must run first for them to apply.
        /// </summary>
        public void Start(string ipaddress, int pow, int readerMode, int searchMode, int session, int tagPopulation, bool freq1, bool freq2, bool freq3, bool freq4)
        {
            if (_liveCheckThread != null)
            {
                return;
            }

            _ipaddress = ipaddress;
            _pow = pow;
            _readerMode = readerMode;
            _searchMode = searchMode;
            _session = session;
            _tagPopulation = tagPopulation;
            // The order matches FREQUENCIES: freq1 enables 916.8 MHz and freq4 enables 920.4 MHz.
            _freq = new bool[] { freq1, freq2, freq3, freq4 };

            _liveCheckThread = new Thread(liveCheck);
            _liveCheckThread.IsBackground = true;
            _liveThreadStop = false;
            _liveCheckThread.Start();
        }

        public override void Stop()
        {
            if (_liveCheckThread != null && _liveCheckThread.IsAlive)
            {
                _liveThreadStop = true;
                // Join has no timeout, so Stop blocks until the loop notices the flag, which can
                // include a connect attempt in progress.
                _liveCheckThread.Join();
            }
            _liveCheckThread = null;

            // Stopping the reader waits for its report thread, which takes _lock, so the lock is
            // held only to read and clear the flag.
            bool connected;
            lock (_lock)
            {
                connected = _connected;
                _connected = false;
            }
            // Only a reader that finished starting is stopped and disconnected. After a lost
            // connection, _connected is already false, so OnDisconnected is not raised a second
            // time.
            if (connected)
            {
                try
                {
                    // An OctaneSdkException from stopping is ignored, so Disconnect still runs.
                    _reader.Stop();
                }
                catch (OctaneSdkException)
                {
                }
                _reader.Disconnect();
                OnDisconnected();
            }
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    // Each pass while disconnected makes a full attempt: connect, query defaults,
                    // apply settings and start.
                    if (!_connected)
                    {
                        try
                        {
                            _reader.Connect(_ipaddress);
                            Settings settings = _reader.QueryDefaultSettings();
                            // The index is clamped into range; for example, a reader mode of 7
                            // selects AutoSetDenseReader, the last entry.
                            settings.ReaderMode = READER_MODES[Math.Max(0, Math.Min(_readerMode, READER_MODES.Length - 1))];
                            settings.SearchMode = SEARCH_MODES[Math.Max(0, Math.Min(_searchMode, SEARCH_MODES.Length - 1))];
                            settings.Session = (ushort)_session;
                            settings.TagPopulationEstimate = (ushort)_tagPopulation;
                            // Index 0 of the power list is 30 dBm, each step 0.5 dBm lower.
                            settings.Antennas.TxPowerInDbm = 30 - _pow * 0.5;
                            // A new list replaces the default channels, so only checked boxes are
                            // used; with none checked, the list stays empty.
                            settings.TxFrequenciesInMhz = new List<double>();
                            for (int i = 0; i < FREQUENCIES.Length; i++)
                            {
                                if (_freq[i])
                                {
                                    settings.TxFrequenciesInMhz.Add(FREQUENCIES[i]);
                                }
                            }
                            _reader.ApplySettings(settings);
                            _reader.Start();
                            // The list is cleared on every successful start, so each tag in the
                            // field reports again after a reconnect.
                            _tagList.Clear();
                            _connected = true;
                            OnConnected();
                        }
                        catch (OctaneSdkException)
                        {
                            // A failure anywhere in the sequence disconnects and leaves _connected
                            // false, so the next pass, one second later, retries from Connect.
                            _reader.Disconnect();
                        }
                    }

                    if (_tagList.Count > 0)
                    {
                        List<string> removeTagList = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            // With a 3000 ms limit checked once a second, a tag can report again
                            // between 3 and about 4 s after it was last seen.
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
                }

                if (!_liveThreadStop)
                {
                    // The sleep is skipped once the flag is set, so Stop's Join returns sooner.
                    Thread.Sleep(1000);
                }
            }
        }

        private void _reader_TagsReported(ImpinjReader sender, TagReport report)
        {
            lock (_lock)
            {
                foreach (Tag tag in report.Tags)
                {
                    // Only the EPC forms the key, so a repeat read from another antenna still
                    // counts as already seen.
                    string epc = tag.Epc.ToHexString();
                    if (_tagList.ContainsKey(epc))
                    {
                        _tagList[epc] = Environment.TickCount;
                    }
                    else
                    {
                        _tagList.Add(epc, Environment.TickCount);
                        // OnFindTag is raised inside the lock, once for each EPC that is new in
                        // this report.
                        OnFindTag(epc);
                    }
                }
            }
        }

        /// <summary>
        /// The next liveCheck pass connects again.
        /// </summary>
        private void _reader_ConnectionLost(ImpinjReader reader)
        {
            lock (_lock)
            {
                _connected = false;
                // OnDisconnected is raised here rather than in Stop, because Stop later finds
                // _connected false.
                OnDisconnected();
            }
        }
    }
}
