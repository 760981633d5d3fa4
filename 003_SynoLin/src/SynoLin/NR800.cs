/*
 * Runs an NR800 reader on a serial COM port through the UHF library and reports each newly seen
 * tag EPC via OnFindTag. Start launches a live-check thread that connects at 115200 baud when the
 * link is down, then sets power and output and starts inventory. Every 3 s the same thread drops
 * tags unseen for over 3000 ms. Tag events and the expiry pass share _tagList under _lock. The
 * port-state event raises the connect and disconnect notices and restarts inventory when the port
 * reconnects.
 */
using CYTEREN.UHF;
using CYTEREN.UHF.Parameters;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using static CYTEREN.UHF.UHF;

namespace SynoLin
{
    public class NR800 : HandyClass
    {
        private UHF _nr800;

        int _port;
        int _pow;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        object _lock = new object();

        Hashtable _tagList = new Hashtable();

        public NR800()
        {
            _nr800 = new UHF(OperationMode.API, ConnectionMedia.Serial);
            _nr800.OnIOStateChanged += _nr800_OnIOStateChanged;
            _nr800.OnPortStateChanged += _nr800_OnPortStateChanged;
            _nr800.OnTagPresented += _nr800_OnTagPresented;
        }

        /// <summary>
        /// On a repeat sighting epc is blanked, so OnFindTag, called after the lock is released,
        /// fires only for entries just added. An empty EpcHex would be stored but never reported.
        /// </summary>
        private void _nr800_OnTagPresented(object sender, TagInformationFormat tagInformation)
        {
            string epc = tagInformation.EpcHex;
            lock (_lock)
            {
                if (_tagList.ContainsKey(epc))
                {
                    _tagList[epc] = Environment.TickCount;
                    epc = "";
                }
                else
                {
                    _tagList.Add(epc, Environment.TickCount);
                }
            }
            if (epc.Length > 0)
            {
                OnFindTag(epc);
            }
        }

        private void _nr800_OnPortStateChanged(object sender, string portName, PortState portState)
        {
            // A removed port and a disconnected port both count as a disconnect. Only Connected
            // restarts inventory, and it stops any running inventory first.
            if(portState == PortState.Removed || portState == PortState.Disconnected)
            {
                OnDisconnected();
            }
            if(portState == PortState.Connected)
            {
                OnConnected();
                _nr800.StopInventory();
                _nr800.StartInventory(RFScanTriggerSource.UHF, TagPresentedType.PCEPCUSER);
            }
        }

        private void _nr800_OnIOStateChanged(IONumber ioNumber, IOState ioState)
        {
            
        }

        public override void Start(int port)
        {
            
        }

        /// <summary>
        /// Forwards with buzzer set to false.
        /// </summary>
        public void Start(int port, int pow)
        {
            Start(port, pow, false);
        }

        /// <summary>
        /// Port and power are stored even while the thread runs, so a second call changes the
        /// values used at the next connect. The thread itself is started only once.
        /// </summary>
        public void Start(int port,int pow, bool buzzer)
        {
            _port = port;
            _pow = pow;

            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        public override void SendIndex(int index)
        {
           
        }

        public override void SendData(string data)
        {

        }

        public void SendDataEx(string data)
        {
           
        }

        /// <summary>
        /// Waits at most 5 s for the thread, then disconnects only if the reader reports a
        /// connection; OnDisconnected is raised either way.
        /// </summary>
        public override void Stop()
        {
            _liveThreadStop = true;
            if (_liveCheckThread != null)
                _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            if (_nr800.IsConnected)
            {
                _nr800.Disconnect();
            }

            OnDisconnected();
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (!_nr800.IsConnected)
                    {
                        // The port name is built from the number, e.g. 3 gives "COM3".
                        if (_nr800.Connect("COM" + _port.ToString(), "115200"))
                        {
                            OnConnected();
                            _nr800.StopInventory();
                            _nr800.InitializeSettings();
                            _nr800.EnableKeyboardOutput(true, false);
                            // Power is 24 minus the Start value, e.g. pow 4 gives 20.
                            _nr800.SetRfPower(true, 24 - _pow);
                            _nr800.SetDecodedType(false, DecodedType.EPCEPCUSER);
                            _nr800.StartInventory(RFScanTriggerSource.UHF, TagPresentedType.PCEPCUSER);
                        }
                    }

                    //清除过期的标签
                    if (_tagList.Count > 0)
                    {
                        List<string> removeTagList = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            // Runs under the same _lock as the tag handler; a tag removed here is
                            // reported again at its next read.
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
                    Thread.Sleep(3000);
                }
            }
        }
    }
}
