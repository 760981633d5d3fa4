// Stand-in for the NurApiDotNet reader SDK (class NurApi): the members NordicNur calls. With USB
// auto-connect on, the reader attaches while SYNOLIN_TAGS_NURAPI names an existing file; the
// inventory stream puts that file's lines (see stubs/TagFile/TagFile.cs) in tag storage each round.
using System;
using System.Collections.Generic;
using System.Threading;
using StubTags;

namespace NurApiDotNet
{
    public class NurApi
    {
        const string SDK = "NURAPI";

        public class NurEventArgs : EventArgs
        {
        }

        public class InventoryStreamData
        {
            public bool stopped;
        }

        public class InventoryStreamEventArgs : EventArgs
        {
            /// <summary>
            /// stopped always stays false here, where a NUR reader's stream ends by itself and
            /// reports that through this flag.
            /// </summary>
            public InventoryStreamData data = new InventoryStreamData();
        }

        public class Tag
        {
            readonly string _epc;
            public Tag(string epc) { _epc = epc; }
            public string GetEpcString() { return _epc; }
        }

        public event EventHandler<NurEventArgs> ConnectedEvent;
        public event EventHandler<NurEventArgs> DisconnectedEvent;
        public event EventHandler<InventoryStreamEventArgs> InventoryStreamEvent;

        readonly List<Tag> _tagStorage = new List<Tag>();
        Thread _thread;
        volatile bool _autoConnect;
        volatile bool _connected;
        volatile bool _streaming;

        public int TxLevel { get; set; }

        public void SetUsbAutoConnect(bool on)
        {
            _autoConnect = on;
            if (on && _thread == null)
            {
                _thread = new Thread(Run);
                _thread.IsBackground = true;
                _thread.Start();
            }
        }

        public bool IsConnected() { return _connected; }
        public bool IsInventoryStreamRunning() { return _streaming; }
        public void StartInventoryStream() { _streaming = _connected; }
        public void StopInventoryStream() { _streaming = false; }

        public List<Tag> GetTagStorage()
        {
            lock (_tagStorage) return new List<Tag>(_tagStorage);
        }

        public void ClearTags()
        {
            lock (_tagStorage) _tagStorage.Clear();
        }

        public void Disconnect()
        {
            _streaming = false;
            if (_connected)
            {
                _connected = false;
                if (DisconnectedEvent != null) DisconnectedEvent(this, new NurEventArgs());
            }
        }

        void Run()
        {
            while (_autoConnect)
            {
                if (!_connected && TagFile.Present(SDK))
                {
                    _connected = true;
                    if (ConnectedEvent != null) ConnectedEvent(this, new NurEventArgs());
                }
                else if (_connected && !TagFile.Present(SDK))
                {
                    Disconnect();
                }
                else if (_connected && _streaming)
                {
                    lock (_tagStorage)
                    {
                        // Each round appends every line again, so storage holds one entry per
                        // read, while NurApi's tag storage keeps one entry per tag.
                        foreach (string epc in TagFile.Read(SDK)) _tagStorage.Add(new Tag(epc));
                    }
                    if (InventoryStreamEvent != null) InventoryStreamEvent(this, new InventoryStreamEventArgs());
                }
                Thread.Sleep(500);
            }
            _thread = null;
        }
    }
}
