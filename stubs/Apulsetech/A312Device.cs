// Stand-in for the Apulsetech reader SDK (A312 network reader): the members A312 calls. The device
// is attached while SYNOLIN_TAGS_APULSETECH names an existing file; its lines are the tags reported
// (see stubs/TagFile/TagFile.cs).
using System;
using System.Threading;
using Apulsetech.Connectors.Type;
using Apulsetech.Connectors.Type.Events;
using Apulsetech.Rfid.Types;
using Apulsetech.Rfid.Types.Events;
using StubTags;

namespace Apulsetech.Connectors.Type
{
    public enum ConnectState { Disconnected, Connected }
}

namespace Apulsetech.Connectors.Type.Events
{
    public class ConnectStateEventArgs : EventArgs
    {
        public ConnectStateEventArgs(ConnectState state) { State = state; }
        public ConnectState State { get; private set; }
    }
}

namespace Apulsetech.Rfid.Types
{
    public class AntParam
    {
        public int Power { get; set; }
    }

    public class AntParamInfo
    {
        public AntParam AntParam1 = new AntParam();
        public AntParam AntParam2 = new AntParam();
        public AntParam AntParam3 = new AntParam();
        public AntParam AntParam4 = new AntParam();
    }
}

namespace Apulsetech.Rfid.Types.Events
{
    public class InventoryEventArgs : EventArgs
    {
        public InventoryEventArgs(string epc) { EPC = epc; }
        public string EPC { get; private set; }
    }
}

namespace Apulsetech.Devices.Remote.A312
{
    public class A312Device
    {
        const string SDK = "APULSETECH";

        public event EventHandler<ConnectStateEventArgs> ChangeConnectState;
        public event EventHandler<InventoryEventArgs> InventoryTag;

        AntParamInfo _antParam = new AntParamInfo();
        Thread _inventoryThread;
        volatile bool _inventoryStop;

        public ConnectState ConnectState { get; private set; }

        public bool ConnectWIthNetwork(string ip, int port)
        {
            if (!TagFile.Present(SDK))
            {
                return false;
            }
            SetState(ConnectState.Connected);
            return true;
        }

        public AntParamInfo GetAntParam()
        {
            return ConnectState == ConnectState.Connected ? _antParam : null;
        }

        public void SetAntParam(AntParamInfo info)
        {
            _antParam = info;
        }

        public bool Inventory()
        {
            if (ConnectState != ConnectState.Connected || _inventoryThread != null)
            {
                return false;
            }
            _inventoryStop = false;
            _inventoryThread = new Thread(InventoryLoop);
            _inventoryThread.IsBackground = true;
            _inventoryThread.Start();
            return true;
        }

        public void StopAction()
        {
            _inventoryStop = true;
            if (_inventoryThread != null && _inventoryThread != Thread.CurrentThread)
            {
                _inventoryThread.Join();
            }
            _inventoryThread = null;
        }

        public void Disconnect()
        {
            StopAction();
            if (ConnectState == ConnectState.Connected)
            {
                SetState(ConnectState.Disconnected);
            }
        }

        void InventoryLoop()
        {
            while (!_inventoryStop)
            {
                if (!TagFile.Present(SDK))
                {
                    _inventoryThread = null;
                    SetState(ConnectState.Disconnected);
                    return;
                }
                foreach (string epc in TagFile.Read(SDK))
                {
                    if (InventoryTag != null) InventoryTag(this, new InventoryEventArgs(epc));
                }
                Thread.Sleep(500);
            }
        }

        void SetState(ConnectState state)
        {
            ConnectState = state;
            if (ChangeConnectState != null) ChangeConnectState(this, new ConnectStateEventArgs(state));
        }
    }
}
