/*
 * Drives an ATM2000 module through ModuleApi, opened by port number at 115200 baud, and reports
 * each newly seen tag EPC via OnFindTag. Start(int, int) launches a live-check thread. Every 3 s
 * it reopens the reader when it is closed, programs two antennas, starts a separate inventory
 * thread and expires tags unseen for over 3000 ms. The inventory thread polls the reader once a
 * second with InventoryCallback, which updates _tagList under _lock, the same lock the expiry pass
 * uses. Stop halts the live-check thread before closing the reader, since that thread reopens any
 * reader it finds closed.
 */
using ATM2000LibNet;
using ATM2000LibNet.Types;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace SynoLin
{
    public class ATM2000:HandyClass
    {
        private ModuleApi _reader;

        Thread _liveCheckThread;
        volatile bool _liveThreadStop;

        Thread _inventoryThread;
        /// <summary>
        /// Cleared when a new inventory thread is created, and set by liveCheck or Stop to end it.
        /// </summary>
        volatile bool _inventoryThreadStop;

        int _port;
        int _pow;
        object _lock = new object();

        /// <summary>
        /// Maps each EPC to its last-seen TickCount; both the callback and the expiry pass guard it
        /// with _lock.
        /// </summary>
        Hashtable _tagList = new Hashtable();

        public ATM2000()
        {
            _reader = new ModuleApi();
        }

        /// <summary>
        /// Ignored while the reader is open. The live-check thread reads the stored port and power
        /// on each reopen, and the thread is created only if none exists yet.
        /// </summary>
        public void Start(int port,int pow)
        {
            if(_reader.IsOpened)
            {
                return;
            }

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
        /// Waits for the live thread with no timeout. It then signals the inventory thread, stops
        /// the current operation, closes the reader and waits for the inventory thread. Clearing the list makes every tag
        /// report again after the next Start.
        /// </summary>
        public override void Stop()
        {
            if(_liveCheckThread != null && _liveCheckThread.IsAlive)
            {
                _liveThreadStop = true;
                _liveCheckThread.Join();
            }
            _liveCheckThread = null;

            if (_inventoryThread != null && _inventoryThread.IsAlive)
            {
                _inventoryThreadStop = true;
            }
            _reader.StopOperation();

            _reader.Close();
            if (_inventoryThread != null)
            {
                _inventoryThread.Join();
            }
            _inventoryThread = null;

            _tagList.Clear();

            // OnDisconnected is raised even if the reader was never opened.
            OnDisconnected();
        }

        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                if (!_reader.IsOpened)
                {
                    // At most one inventory thread runs: any earlier one is told to stop and is
                    // joined before the reader is reopened.
                    if (_inventoryThread != null && _inventoryThread.IsAlive)
                    {
                        _inventoryThreadStop = true;
                        _inventoryThread.Join();
                    }
                    try
                    {
                        // A failed open and a thrown exception are both left for the next pass, 3
                        // s later, to retry.
                        if (_reader.Open(_port, 115200).ErrorType == Result.Type.Result_OK)
                        {
                            OnConnected();
                            AntennaState state = new AntennaState();
                            state.Enable = true;
                            // Example: pow 5 gives (30 - 5) * 10 = 250.
                            state.RfPower = (30 - _pow) * 10; //30-行业模块功率(3)
                            state.DwellTime = 1000;
                            // Antennas 0 and 1 get the same settings: enabled, with a dwell time
                            // of 1000.
                            _reader.SetAntennaState(0, state);
                            _reader.SetAntennaState(1, state);

                            _inventoryThread = new Thread(inventory);
                            _inventoryThread.IsBackground = true;
                            _inventoryThreadStop = false;
                            _inventoryThread.Start();
                        }
                    }
                    catch (Exception ex)
                    {
                        string msg = ex.Message;
                    }
                }

                lock (_lock)
                {
                    //清除过期的标签
                    if (_tagList.Count > 0)
                    {
                        List<string> removeTagList = new List<string>();
                        foreach (string key in _tagList.Keys)
                        {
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

        private void inventory()
        {
            while(!_inventoryThreadStop)
            {
                try
                {
                    // Exceptions from Inventory are swallowed so that one failed poll does not end
                    // the thread. The stop flag is checked only between polls.
                    _reader.Inventory(true, InventoryCallback);
                }
                catch (Exception)
                {
                    
                }
                Thread.Sleep(1000);
            }
        }

        void InventoryCallback(List<byte> bytes, ExtInformation extInfo)
        {
            // The bytes become upper-case hex without dashes, and then the first four characters,
            // two bytes, are dropped: {0x12,0x34,0xAB,0xCD} gives "1234ABCD", then "ABCD". A
            // result of exactly four characters is kept whole.
            string epc = BitConverter.ToString(bytes.ToArray()).Replace("-", "");
            if (epc.Length > 4)
            {
                epc = epc.Substring(4);
            }

            // OnFindTag runs while _lock is held, so a slow handler delays the live-check thread's
            // expiry pass.
            lock (_lock)
            {
                if (_tagList.ContainsKey(epc))
                {
                    _tagList[epc] = Environment.TickCount;
                }
                else
                {
                    _tagList.Add(epc, Environment.TickCount);
                    OnFindTag(epc);
                }
            }
        }
    }
}
