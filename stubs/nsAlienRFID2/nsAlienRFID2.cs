// Stand-in for the nsAlienRFID2 reader SDK (clsReader, CAlienServer): the members ALRReader calls.
// The reader is attached while SYNOLIN_TAGS_ALIEN names an existing file; in auto mode it sends the
// notification server a snapshot of the file's tags (see stubs/TagFile/TagFile.cs) whenever that
// set changes, as a reader with NotifyTrigger "Change" does.
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using StubTags;

namespace nsAlienRFID2
{
    public class CAlienServer
    {
        public delegate void ServerConnectionEstablishedEventHandler(string id);
        public delegate void ServerConnectionEndedEventHandler(string id);
        public delegate void ServerMessageReceivedEventHandler(string msg);

        public event ServerConnectionEstablishedEventHandler ServerConnectionEstablished;
        public event ServerConnectionEndedEventHandler ServerConnectionEnded;
        public event ServerMessageReceivedEventHandler ServerMessageReceived;

        internal static readonly Dictionary<string, CAlienServer> Listening = new Dictionary<string, CAlienServer>();
        static int _nextPort = 4000;

        public string NotificationHost { get; private set; }

        public void StartListening()
        {
            lock (Listening)
            {
                if (NotificationHost == null)
                {
                    NotificationHost = "127.0.0.1:" + _nextPort++;
                }
                Listening[NotificationHost] = this;
            }
        }

        public void StopListening()
        {
            lock (Listening)
            {
                if (NotificationHost != null) Listening.Remove(NotificationHost);
            }
        }

        internal void Established(string id)
        {
            if (ServerConnectionEstablished != null) ServerConnectionEstablished(id);
        }

        internal void Message(string msg)
        {
            if (ServerMessageReceived != null) ServerMessageReceived(msg);
        }

        internal void Ended(string id)
        {
            if (ServerConnectionEnded != null) ServerConnectionEnded(id);
        }
    }

    public class clsReader
    {
        const string SDK = "ALIEN";
        // One auto-mode notifier per reader address, as the reader itself keeps running after the
        // session that configured it disconnects.
        static readonly Dictionary<string, Thread> _autoMode = new Dictionary<string, Thread>();

        readonly string _address;
        bool _loggedIn;

        public clsReader(string ip, int port)
        {
            _address = ip + ":" + port;
        }

        public bool IsConnected { get; private set; }
        /// <summary>
        /// These settings are only stored. The notifier always reports when the tag set changes,
        /// whatever NotifyTrigger, AutoAction, PersistTime, AutoStopTimer or RFAttenuation say.
        /// </summary>
        public string AutoAction { get; set; }
        public string PersistTime { get; set; }
        public string AutoStopTimer { get; set; }
        public string NotifyAddress { get; set; }
        public string NotifyTrigger { get; set; }
        public string NotifyMode { get; set; }
        public int RFAttenuation { get; set; }

        public string AutoMode
        {
            get { lock (_autoMode) return _autoMode.ContainsKey(_address) ? "ON" : "OFF"; }
            set
            {
                if (!_loggedIn) return;
                if (value == "ON" && NotifyMode == "ON")
                {
                    string host = NotifyAddress;
                    Thread t = new Thread(() => Notify(host));
                    t.IsBackground = true;
                    lock (_autoMode)
                    {
                        if (_autoMode.ContainsKey(_address)) return;
                        _autoMode[_address] = t;
                    }
                    t.Start();
                }
                else if (value != "ON")
                {
                    AutoModeReset();
                }
            }
        }

        public string Connect()
        {
            IsConnected = TagFile.Present(SDK);
            return IsConnected ? "Connected" : "Not connected";
        }

        /// <summary>
        /// The stub ignores user and password, so login succeeds exactly when Connect found the tag
        /// file, whereas a real reader checks them.
        /// </summary>
        public bool Login(string user, string password)
        {
            _loggedIn = IsConnected;
            return _loggedIn;
        }

        public void AutoModeReset()
        {
            if (!_loggedIn) return;
            lock (_autoMode)
            {
                _autoMode.Remove(_address);
            }
        }

        public void Disconnect()
        {
            IsConnected = false;
            _loggedIn = false;
        }

        bool Running(Thread t)
        {
            lock (_autoMode)
            {
                Thread current;
                return _autoMode.TryGetValue(_address, out current) && current == t;
            }
        }

        void Notify(string host)
        {
            string last = null;
            bool established = false;
            while (Running(Thread.CurrentThread))
            {
                CAlienServer server;
                lock (CAlienServer.Listening)
                {
                    CAlienServer.Listening.TryGetValue(host, out server);
                }
                if (!TagFile.Present(SDK))
                {
                    if (server != null && established) server.Ended(_address);
                    lock (_autoMode) _autoMode.Remove(_address);
                    return;
                }
                if (server != null)
                {
                    if (!established)
                    {
                        established = true;
                        server.Established(_address);
                    }
                    StringBuilder msg = new StringBuilder("#Alien RFID Reader Auto Mode Notification\r\n");
                    foreach (string tag in TagFile.Read(SDK))
                    {
                        msg.Append("Tag:").Append(tag).Append(", Ant:0\r\n");
                    }
                    if (msg.ToString() != last)
                    {
                        last = msg.ToString();
                        server.Message(last);
                    }
                }
                Thread.Sleep(500);
            }
        }
    }
}
