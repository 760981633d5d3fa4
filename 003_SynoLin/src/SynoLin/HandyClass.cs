/*
 * Base class for handheld readers. Subclasses implement the port-based Start, SendIndex, SendData
 * and Stop, while this class supplies the shared Wi-Fi link, events and helpers. BroadcastReply
 * opens a TCP connection to a given address. wifiReadThread then turns each newline-terminated
 * line received into a FindTag event and raises Disconnected when the stream ends, and wifiWrite
 * sends on the same stream. IsZennolioAP checks which USB serial device owns a COM port, and
 * calcrc computes a 16-bit CRC.
 */
using System;
using System.Collections.Concurrent;
using System.Windows.Forms;
using System.Threading;
using System.Text;
using System.Management;
using FenbeLor;
using System.Net.Sockets;


namespace SynoLin
{
    public abstract class HandyClass
    {
        ////////////////////////////////////////////////////////////////////
        //                      外部から利用される変数                     //
        ////////////////////////////////////////////////////////////////////
        public bool IsWifi = false;
        public bool IsStart = false;
        public bool IsConnected = false;
        private const int TCP_PORT = 7722;

        public string WifiIPAddress = "";
        public string DeviceName = "HandyReader";

        private TcpClient _client;
        private NetworkStream _ns;
        private Encoding _enc = System.Text.UTF8Encoding.UTF8;

        protected bool isZennolioAP;

        protected BlockingCollection<string> _queue = new BlockingCollection<string>();

        public abstract void Start(int port);
        public abstract void SendIndex(int index);
        public abstract void SendData(string data);
        public abstract void Stop();

        /// <summary>
        /// Connects only while IsWifi and IsStart are both set and no stream is open, so a repeated
        /// call opens no second link; the lock keeps two callers from both passing the _ns check.
        /// Connection errors are swallowed and leave both fields null.
        /// </summary>
        public void BroadcastReply(string ip)
        {
            lock (_lock)
            {
                if (!IsWifi || !IsStart)
                {
                    return;
                }
                if (_ns != null)
                {
                    return;
                }
                try
                {
                    _client = new TcpClient(ip, TCP_PORT);
                    _ns = _client.GetStream();
                    // With 10 s timeouts, a silent peer makes Read fail, which the read thread
                    // treats as a disconnect.
                    _ns.ReadTimeout = 10000;
                    _ns.WriteTimeout = 10000;
                    new Thread(new ThreadStart(wifiReadThread)).Start();
                    OnConnected();
                }
                catch (System.Exception)
                {
                    _client = null;
                    _ns = null;
                }
            }
        }

        /// <summary>
        /// Reads one byte at a time so a line boundary is seen as soon as it arrives; the loop ends
        /// when _ns becomes null.
        /// </summary>
        private void wifiReadThread()
        {
            byte[] _meta = new byte[4096];
            int _offset = 0;
            while (_ns != null)
            {
                int c = 0;
                // Doubles the buffer once it is full, so a long line grows it 4096 → 8192 → 16384
                // rather than being cut.
                if (_offset == _meta.Length)
                    Array.Resize(ref _meta, _meta.Length * 2);
                try
                {
                    c = _ns.Read(_meta, _offset, 1);
                }
                catch (System.Exception)
                {
                    c = 0;
                }
                // End of stream or any read error closes the client and raises Disconnected;
                // clearing _ns ends the loop and lets BroadcastReply connect again.
                if (c == 0)
                {
                    if (_client != null)
                    {
                        _client.Close();
                    }
                    _ns = null;
                    OnDisconnected();
                }
                else
                {
                    _offset += c;
                    if (_meta[_offset - 1] != '\n')
                    {
                        continue;
                    }
                }
                // Drops only the trailing '\n', and a bare newline (offset 1) gives nothing.
                // Example: bytes 41 42 0A give offset 3 and the tag "AB".
                if (_offset > 1)
                {
                    string x = _enc.GetString(_meta, 0, _offset - 1);
                    OnFindTag(x);
                }
                _offset = 0;
            }
        }

        /// <summary>
        /// Does nothing without a connection. A failed write closes the client, which makes the
        /// read thread's pending Read fail and take the disconnect path.
        /// </summary>
        protected void wifiWrite(byte[] data)
        {
            if ((_client == null) && (_ns == null))
            {
                return;
            }
            try
            {
                _ns.Write(data, 0, data.Length);
            }
            catch (System.Exception)
            {
                if (_client != null)
                {
                    _client.Close();
                }
            }
        }
        protected void wifiWrite(string data)
        {
            byte[] c = _enc.GetBytes(data);
            wifiWrite(c);
        }
        protected void wifiDisconnect()
        {
            if (_ns != null && _client != null)
            {
                _client.Close();
            }
        }

        /// <summary>
        /// IsConnected is set after the handlers return, so handlers still see the old value; the
        /// same holds in OnDisconnected.
        /// </summary>
        protected void OnConnected()
        {
            if (Connected != null)
            {
                Connected(this, new EventArgs());
            }
            IsConnected = true;
        }

        protected void OnDisconnected()
        {
            if (Disconnected != null)
            {
                Disconnected(this, new EventArgs());
            }
            IsConnected = false;
        }

        protected void OnFindTag(string tagid)
        {
            if (FindTag != null)
            {
                FindTag(this, new DorlatixHandyEventArgs(tagid));
            }
        }

        /// <summary>
        /// Finds the Windows Plug and Play device whose name contains "(COMn)" for the given port
        /// and reports whether its name also carries the expected USB-to-UART bridge text. The
        /// closing parenthesis keeps port 1 from matching COM12, and a name starting with the port
        /// tag is not matched. Returns false when no device carries that port.
        /// </summary>
        protected bool IsZennolioAP(int port)
        {
            using (ManagementClass module = new ManagementClass("Win32_PnPEntity"))
            using (ManagementObjectCollection instances = module.GetInstances())
            {
                foreach (ManagementObject obj in instances)
                {
                    using (obj)
                    {
                        object name = obj.GetPropertyValue("Name");
                        if (name != null)
                        {
                            String nameString = name.ToString();
                            if (nameString.IndexOf("(COM" + port + ")") > 0)
                            {
                                return (nameString.IndexOf("CP210x USB to UART Bridge") >= 0);
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// CRC-16 with polynomial 0x1021, initial value 0, most significant bit first and no final
        /// XOR, over the first count bytes. Example: the single byte 0x01 starts crc at 0x0100,
        /// reaches 0x8000 after seven shifts, and the eighth gives 0x10000 ^ 0x1021, masked to
        /// 0x1021.
        /// </summary>
        protected int calcrc(byte[] ptr, int count)
        {
            // 引数	１．データへへのポインタ
            //		２．データの数
            // 戻り値	計算したCRCデータ
            int crc;
            int i;
            int j;
            crc = 0;
            for (i = 0; i < count; ++i)
            {
                // Bits above 16 are not cleared inside the loop. Only left shifts and XOR are
                // used, so they never reach the low 16 bits, and the final mask drops them.
                crc ^= (ptr[i] << 8);
                for (j = 0; j < 8; ++j)
                {
                    if ((crc & 0x8000) != 0)
                    {
                        crc = (crc << 1) ^ 0x1021;
                    }
                    else
                    {
                        crc <<= 1;
                    }
                }
            }
            return crc & 0xFFFF;
        }
        ////////////////////////////////////////////////////////////////////
        //                      イベント処理                             //
        ////////////////////////////////////////////////////////////////////
        public event EventHandler Connected;
        public event EventHandler Disconnected;
        public event DorlatixHandyEventHandler FindTag;
        /// <summary>
        /// Guards only the connection setup in BroadcastReply.
        /// </summary>
        private object _lock = new object();
    }
}
