/*
 * Streams inventory from a NUR reader over USB and reports tags through OnFindTag. Start turns on
 * USB auto-connect. The connected event then sets the transmit level and starts the inventory
 * stream. Each stream event walks the reader's tag storage, clears it, and restarts the stream if
 * it has stopped. There is no expiry thread: _tagList keeps every EPC, and a tag is reported again
 * only when its previous sighting is over 3000 ms old.
 */
using NurApiDotNet;
using System;
using System.Collections;

namespace SynoLin
{
    public class NordicNur : HandyClass
    {
        private NurApi hNur;

        int _pow;
        Hashtable _tagList = new Hashtable();

        public NordicNur()
        {
            hNur = new NurApi();
            // Auto-connect stays off until Start, so building the object does not connect.
            hNur.SetUsbAutoConnect(false);
            hNur.ConnectedEvent += new EventHandler<NurApi.NurEventArgs>(hNur_ConnectedEvent);
            hNur.DisconnectedEvent += new EventHandler<NurApi.NurEventArgs>(hNur_DisconnectedEvent);
            hNur.InventoryStreamEvent += new EventHandler<NurApi.InventoryStreamEventArgs>(hNur_InventoryStreamEvent);
        }

        void hNur_InventoryStreamEvent(object sender, NurApi.InventoryStreamEventArgs e)
        {
            foreach (NurApi.Tag tag in hNur.GetTagStorage())
            {
                if (_tagList.ContainsKey(tag.GetEpcString()))
                {
                    // Example: a tag last seen at tick 1000 and seen again at 4500 gives 3500 >
                    // 3000, so it is reported again. The timestamp is refreshed either way.
                    if (Environment.TickCount - (int)_tagList[tag.GetEpcString()] > 3000)
                    {
                        OnFindTag(tag.GetEpcString());
                    }
                    _tagList[tag.GetEpcString()] = Environment.TickCount;
                }
                else
                {
                    _tagList.Add(tag.GetEpcString(), Environment.TickCount);
                    OnFindTag(tag.GetEpcString());
                }
            }
            // Clearing storage after each event means the next event lists only tags read since
            // then.
            hNur.ClearTags();

            if (e.data.stopped)
            {
                hNur.StartInventoryStream();
            }
        }

        void hNur_DisconnectedEvent(object sender, NurApi.NurEventArgs e)
        {
            OnDisconnected();
        }

        void hNur_ConnectedEvent(object sender, NurApi.NurEventArgs e)
        {
            OnConnected();
            hNur.TxLevel = _pow;
            hNur.StartInventoryStream();
        }

        /// <summary>
        /// The argument is used as the transmit level, which is applied when the connected event
        /// fires.
        /// </summary>
        public override void Start(int port)
        {
            _pow = port;

            hNur.SetUsbAutoConnect(true);
        }

        public override void Stop()
        {
            if(hNur.IsConnected() && hNur.IsInventoryStreamRunning())
            {
                hNur.StopInventoryStream();
            }
            if(hNur.IsConnected())
            {
                hNur.Disconnect();
            }
            hNur.SetUsbAutoConnect(false);
        }

        public override void SendData(string data)
        {

        }

        public override void SendIndex(int index)
        {

        }
    }
}
