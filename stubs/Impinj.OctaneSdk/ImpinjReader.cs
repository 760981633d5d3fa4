// Stand-in for the Impinj.OctaneSdk reader SDK (ImpinjReader and the settings and report types):
// the members Revolution calls. The reader at any address answers while SYNOLIN_TAGS_OCTANE names an
// existing file; once started it reports that file's lines (see stubs/TagFile/TagFile.cs) as tags
// every half second, and raises ConnectionLost when the file goes away.
using System;
using System.Collections.Generic;
using System.Threading;
using StubTags;

namespace Impinj.OctaneSdk
{
    public enum ReaderMode
    {
        MaxThroughput = 0, Hybrid = 1, DenseReaderM4 = 2, DenseReaderM8 = 3, MaxMiller = 4,
        DenseReaderM4Two = 5, AutoSetDenseReader = 1000
    }

    public enum SearchMode { ReaderSelected = 0, SingleTarget = 1, DualTarget = 2, TagFocus = 3 }

    public class OctaneSdkException : Exception
    {
        public OctaneSdkException(string message) : base(message) { }
    }

    public class AntennaConfigGroup
    {
        public double TxPowerInDbm { get; set; }
    }

    public class Settings
    {
        public ReaderMode ReaderMode { get; set; }
        public SearchMode SearchMode { get; set; }
        public ushort Session { get; set; }
        public ushort TagPopulationEstimate { get; set; }
        public AntennaConfigGroup Antennas { get; } = new AntennaConfigGroup();
        public List<double> TxFrequenciesInMhz { get; set; } = new List<double>();
    }

    public class TagData
    {
        readonly string _hex;
        public TagData(string hex) { _hex = hex; }
        public string ToHexString() { return _hex; }
    }

    public class Tag
    {
        public TagData Epc { get; set; }
    }

    public class TagReport
    {
        public List<Tag> Tags { get; } = new List<Tag>();
    }

    public delegate void TagsReportedHandler(ImpinjReader sender, TagReport report);
    public delegate void ConnectionLostHandler(ImpinjReader reader);

    public class ImpinjReader
    {
        const string SDK = "OCTANE";

        public event TagsReportedHandler TagsReported;
        public event ConnectionLostHandler ConnectionLost;

        Settings _settings;
        Thread _thread;
        volatile bool _running;

        public bool IsConnected { get; private set; }

        public void Connect(string address)
        {
            if (!TagFile.Present(SDK))
            {
                throw new OctaneSdkException("Failed to connect to the reader at " + address);
            }
            IsConnected = true;
        }

        public Settings QueryDefaultSettings()
        {
            CheckConnected();
            // Gives a Settings with every field at its type's default, where the Octane SDK asks
            // the reader for its own defaults.
            return new Settings();
        }

        public void ApplySettings(Settings settings)
        {
            CheckConnected();
            // The settings are only kept: nothing here reads them, so power, mode, session and
            // frequencies leave the reports unchanged, unlike the Octane SDK, which sends them to
            // the reader.
            _settings = settings;
        }

        public void Start()
        {
            CheckConnected();
            if (_thread != null) return;
            _running = true;
            _thread = new Thread(Run);
            _thread.IsBackground = true;
            _thread.Start();
        }

        public void Stop()
        {
            CheckConnected();
            _running = false;
            if (_thread != null && _thread != Thread.CurrentThread) _thread.Join();
            _thread = null;
        }

        public void Disconnect()
        {
            _running = false;
            if (_thread != null && _thread != Thread.CurrentThread) _thread.Join();
            _thread = null;
            IsConnected = false;
        }

        void CheckConnected()
        {
            if (!IsConnected) throw new OctaneSdkException("Not connected to a reader");
        }

        void Run()
        {
            while (_running)
            {
                if (!TagFile.Present(SDK))
                {
                    _running = false;
                    _thread = null;
                    IsConnected = false;
                    if (ConnectionLost != null) ConnectionLost(this);
                    return;
                }
                TagReport report = new TagReport();
                foreach (string epc in TagFile.Read(SDK))
                {
                    report.Tags.Add(new Tag { Epc = new TagData(epc) });
                }
                if (report.Tags.Count > 0 && TagsReported != null) TagsReported(this, report);
                Thread.Sleep(500);
            }
        }
    }
}
