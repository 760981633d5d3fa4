/*
 * Drives a networked reader through the nsAlienRFID2 library. A background thread logs in on port
 * 23, puts the reader into autonomous mode with notifications aimed at a local CAlienServer, and
 * exits once that succeeds. Tag reports then arrive as text in _alienServer_ServerMessageReceived,
 * which keeps _tagList in step with the latest message and raises OnFindTag for each newly seen
 * ID. The reader is started through Start(string, int); Start(int) does nothing. Stop joins the
 * thread, logs in again to reset autonomous mode and stops the listener.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading;

namespace SynoLin
{
    public class ALRReader : HandyClass
    {
        nsAlienRFID2.CAlienServer _alienServer;
        
        /// <summary>
        /// Set only by liveCheck after a full setup and cleared by Stop; while it is true, Start
        /// returns at once and Stop performs the reader reset.
        /// </summary>
        bool _connected;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;

        private string _ipaddress;

        int _pow;
        /// <summary>
        /// Maps tag ID to a seen-in-this-message flag; guarded by the instance lock (lock(this) and
        /// the Synchronized handler), not by _lock.
        /// </summary>
        Dictionary<string,bool> _tagList = new Dictionary<string,bool>();

        object _lock = new object();

        ZENNOLIOClientUtil _clientUtil = new ZENNOLIOClientUtil("ClientSetting");

        public ALRReader() : base()
        {
            _alienServer = new nsAlienRFID2.CAlienServer();
            _alienServer.ServerConnectionEstablished += new nsAlienRFID2.CAlienServer.ServerConnectionEstablishedEventHandler(_alienServer_ServerConnectionEstablished);
            _alienServer.ServerConnectionEnded += new nsAlienRFID2.CAlienServer.ServerConnectionEndedEventHandler(_alienServer_ServerConnectionEnded);
            _alienServer.ServerMessageReceived += new nsAlienRFID2.CAlienServer.ServerMessageReceivedEventHandler(_alienServer_ServerMessageReceived);
        }

        /// <summary>
        /// Empty; this reader needs an IP address, so it is started through Start(string, int).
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

        public void Start(string ipaddress, int pow)
        {
            if (_connected)
            {
                return;
            }

            _ipaddress = ipaddress;
            _pow = pow;

            // An ended thread stays referenced until Stop sets the field to null, so a second
            // Start without a Stop creates no new thread.
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void Stop()
        {
            if (_liveCheckThread != null)
            {
                if (_liveCheckThread.IsAlive)
                {
                    _liveThreadStop = true;
                    _liveCheckThread.Join();
                }
            }
            _liveCheckThread = null;

            if (!_connected)
            {
                return;
            }

            // A separate session is opened only to turn autonomous mode off; the listener is
            // stopped afterwards whether or not the login succeeded.
            nsAlienRFID2.clsReader reader = new nsAlienRFID2.clsReader(_ipaddress, 23);
            reader.Connect();
            if (reader.IsConnected && reader.Login(_clientUtil.GetStrValue("AlienUser", Properties.Settings.Default.AlienUser), _clientUtil.GetStrValue("AlienPassword", Properties.Settings.Default.AlienPassword)))
            {
                reader.AutoModeReset();
            }
            reader.Disconnect();
                
            _alienServer.StopListening();
            _connected = false;
            OnDisconnected();
        }

        void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (!_connected)
                    {
                        // Each attempt uses a new session; a failed connect or login closes it,
                        // and the loop retries after 3 s.
                        nsAlienRFID2.clsReader reader = new nsAlienRFID2.clsReader(_ipaddress, 23);
                        reader.Connect();
                        if (reader.IsConnected && reader.Login(_clientUtil.GetStrValue("AlienUser", Properties.Settings.Default.AlienUser), _clientUtil.GetStrValue("AlienPassword", Properties.Settings.Default.AlienPassword)))
                        {
                            // The listener is started before NotifyAddress is read from it, so the
                            // reader is told where to send notifications.
                            _alienServer.StartListening();
                            reader.AutoModeReset();
                            reader.AutoAction = "Acquire";
                            reader.PersistTime = "5";
                            reader.AutoStopTimer = "0";
                            reader.NotifyAddress = _alienServer.NotificationHost;
                            reader.NotifyTrigger = "Change";
                            reader.NotifyMode = "ON";
                            // Worked example: _pow = 3 gives an attenuation of 15.
                            reader.RFAttenuation = _pow * 5;
                            reader.AutoMode = "ON";
                            reader.Disconnect();
                            lock (this)
                            {
                                _tagList.Clear();
                            }
                            _connected = true;
                            // Ends the loop after the first successful setup; this thread does not
                            // retry after later drops.
                            _liveThreadStop = true;
                            OnConnected();
                        }
                        else
                        {
                            reader.Disconnect();
                        }
                    }
                }

                if (!_liveThreadStop)
                {
                    Thread.Sleep(3000);
                }
            }
        }

        /// <summary>
        /// Synchronized locks this instance, the same lock liveCheck takes while clearing _tagList.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private void _alienServer_ServerMessageReceived(string msg)
        {
            // Every known tag is marked unseen here, the tags in this message are marked below,
            // and the sweep at the end removes the rest. A tag that is missing from one message is
            // therefore reported again when it returns.
            foreach (string key in new List<string>(_tagList.Keys))
            {
                _tagList[key] = false;
            }

            string[] tags = msg.Split('\n');

            foreach (string tag in tags)
            {
                if (tag.Length > 4 && tag.Substring(0, 4).Equals("Tag:"))
                {
                    // Example: the line "Tag:E200 1234,rest" gives the ID "E2001234".
                    string id = tag.Split(',')[0].Replace("Tag:", "").Replace(" ", "");
                    if (_tagList.ContainsKey(id))
                    {
                        _tagList[id] = true;
                    }
                    else
                    {
                        _tagList.Add(id, true);
                        OnFindTag(id);
                    }
                }
            }

            List<string> removeKey = new List<string>();
            foreach (string key in _tagList.Keys)
            {
                if (!_tagList[key])
                {
                    removeKey.Add(key);
                }
            }

            foreach (string key in removeKey)
            {
                _tagList.Remove(key);
            }
        }

        private void _alienServer_ServerConnectionEstablished(string id)
        {
        }

        /// <summary>
        /// Only raises the event; _connected stays true and no thread is restarted.
        /// </summary>
        private void _alienServer_ServerConnectionEnded(string id)
        {
            OnDisconnected();
        }
    }
}
