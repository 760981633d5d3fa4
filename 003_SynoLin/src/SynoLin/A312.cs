/*
 * Connects to an A312 reader over the network and reports each newly seen tag EPC through
 * OnFindTag. Start(string, int) launches a background thread that runs a pass about once a second:
 * it reconnects when the device is down, sets antenna power and starts inventory once connected,
 * and drops tags not seen for over 3000 ms. The device's connect-state event keeps _connected in
 * step with the device. Its tag event records sighting times in _tagList, which both that event
 * and the thread guard with lock(_tagList).
 */
using Apulsetech.Connectors.Type;
using Apulsetech.Devices.Remote.A312;
using Apulsetech.Rfid.Types;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace SynoLin
{
    public class A312 : HandyClass
    {
        A312Device _a312;

        Thread _liveCheckThread;
        /// <summary>
        /// Set by Stop and read by the worker thread on each pass; volatile so the loop sees the
        /// change without taking a lock.
        /// </summary>
        volatile bool _liveThreadStop;
        bool _connected;
        /// <summary>
        /// Reset to false after every successful connect so the next pass sets power and restarts
        /// inventory; a dropped link leaves it true until that reconnect.
        /// </summary>
        bool _inventoryRunning;

        /// <summary>
        /// Maps each EPC string to the Environment.TickCount of its last sighting; a key present
        /// here is not reported again until the expiry pass removes it.
        /// </summary>
        Hashtable _tagList = new Hashtable();

        string _ipaddress;
        int _pow;

        object _lock=new object();

        public A312()
        {
            _a312 = new A312Device();
            _a312.ChangeConnectState += _a312_ChangeConnectState;
            _a312.InventoryTag += _a312_InventoryTag;
        }

        /// <summary>
        /// Only a first sighting, or a sighting after the entry expired, sets isNew. OnFindTag is
        /// called after the lock is released, so a slow handler does not hold up the worker
        /// thread's expiry pass.
        /// </summary>
        private void _a312_InventoryTag(object sender, Apulsetech.Rfid.Types.Events.InventoryEventArgs e)
        {
            bool isNew = false;
            lock (_tagList)
            {
                if (_tagList.ContainsKey(e.EPC))
                {
                    _tagList[e.EPC] = Environment.TickCount;
                }
                else
                {
                    _tagList.Add(e.EPC, Environment.TickCount);
                    isNew = true;
                }
            }
            if (isNew)
            {
                OnFindTag(e.EPC);
            }
        }

        /// <summary>
        /// liveCheck consults _connected, so a Disconnected state here lets the next pass try
        /// ConnectWIthNetwork again.
        /// </summary>
        private void _a312_ChangeConnectState(object sender, Apulsetech.Connectors.Type.Events.ConnectStateEventArgs e)
        {
            if (e.State == ConnectState.Connected)
            {
                OnConnected();
                _connected = true;
            }
            if (e.State == ConnectState.Disconnected)
            {
                OnDisconnected();
                _connected = false;
            }
        }

        public override void SendData(string data)
        {
            
        }

        public override void SendIndex(int index)
        {
            
        }

        public override void Start(int port)
        {
            
        }

        /// <summary>
        /// Only this overload starts the reader. A call while the worker thread exists is ignored,
        /// so a new address or power needs Stop first.
        /// </summary>
        public void Start(string ipaddress,int pow)
        {
            if (_liveCheckThread != null)
            {
                return;
            }

            _ipaddress = ipaddress;
            _pow = pow;
            
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
        }

        /// <summary>
        /// Joins the worker with no timeout, so it can block for the rest of a pass and its sleep.
        /// Clearing the reference lets Start run again.
        /// </summary>
        public override void Stop()
        {
            if (_liveCheckThread != null && _liveCheckThread.IsAlive)
            {
                _liveThreadStop = true;
                _liveCheckThread.Join();
            }
            _liveCheckThread = null;

            _a312.Disconnect();
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (!_connected && _a312.ConnectState == ConnectState.Disconnected)
                    {
                        // Port 20058 is fixed and the address comes from Start. A new session
                        // starts with an empty tag list, so every tag in range is reported again.
                        if (_a312.ConnectWIthNetwork(_ipaddress, 20058))
                        {
                            lock (_tagList)
                            {
                                _tagList.Clear();
                            }
                            _inventoryRunning = false;
                        }
                    }
                    else if (_connected && !_inventoryRunning)
                    {
                        //在待机模式，开始盘点
                        AntParamInfo a = _a312.GetAntParam();
                        if (a != null)
                        {
                            // Each of the four antennas gets 30 minus the Start power, e.g. pow 5
                            // gives 25. If GetAntParam returns null, nothing is set and the next
                            // pass tries again.
                            a.AntParam1.Power = 30-_pow;
                            a.AntParam2.Power = 30 - _pow;
                            a.AntParam3.Power = 30 - _pow;
                            a.AntParam4.Power = 30 - _pow;
                            _a312.SetAntParam(a);

                            _inventoryRunning = _a312.Inventory();
                            // When Inventory reports failure, the reader is told to stop its
                            // action so that the next pass can retry from idle.
                            if (!_inventoryRunning)
                            {
                                _a312.StopAction();
                            }
                        }
                    }

                    //清除过期的标签
                    lock (_tagList)
                    if (_tagList.Count > 0)
                    {
                        List<string> removeTagList = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
                            // Example: a tag last seen at tick 10000 and checked at 13500 gives
                            // 3500 > 3000, so it is removed and counts as new at its next read.
                            // Keys are collected first because the Hashtable cannot change while
                            // its keys are being enumerated.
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

                // The flag is checked again so that Stop does not wait an extra second after the
                // pass ends.
                if (!_liveThreadStop)
                {
                    Thread.Sleep(1000);
                }
            }
        }
    }
}
