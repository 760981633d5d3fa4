/*
 * Keeps a serial port open on a background thread and turns each comma-separated line it receives
 * into a tag report. Start stores the port number and launches liveCheck, which every 3 seconds
 * creates the port if needed, tries to open it and raises the connected or disconnected event. The
 * DataReceived handler reads whole lines and passes on the last field. Both share _com and take
 * _lock around port creation and reads. Stop ends the thread, then closes and disposes the port.
 */
using System;
using System.IO.Ports;
using System.Linq;
using System.Threading;

namespace SynoLin
{
    public class MR11A7 : HandyClass
    {
        #region Fields
        private SerialPort _com = null;

        private int _port;

        // Live Check Thread for Polling
        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        /// <summary>
        /// Shared by the live check thread, which creates and discards _com, and the DataReceived
        /// handler, which reads from it, so a line is never read while the port is being replaced.
        /// </summary>
        private object _lock = new Object();
        #endregion

        #region Constructor
        public MR11A7()
        {
        }
        #endregion

        public override void Start(int port)
        {
            _port = port;
            // Live Check Start
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(liveCheck));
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

        public override void Stop()
        {
            // Set before the join so liveCheck leaves its loop; the flag is read before each pass
            // and before each 3-second sleep, and Join waits at most 5 seconds.
            _liveThreadStop = true;

            // Live Check Thread End
            if (_liveCheckThread != null)
                _liveCheckThread.Join(5000);
            _liveCheckThread = null;

            // Close Port
            if (_com != null && _com.IsOpen)
                _com.Close();
            if (_com != null)
                _com.Dispose();

            _com = null;

            // Disconnected Event Fire
            OnDisconnected();
        }
        #region Private Method

        /// <summary>
        /// 블루투스 COM 포트 Live Check Thread
        /// </summary>
        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (_com == null)
                    {
                        // The port name is COM plus the number, e.g. port 3 opens COM3; ReadLine
                        // in the data handler splits on CRLF and gives up after 500 ms.
                        _com = new SerialPort("COM" + _port.ToString());
                        _com.NewLine = "\r\n";
                        _com.ReadTimeout = 500;
                        _com.WriteTimeout = 500;

                        _com.DataReceived += new SerialDataReceivedEventHandler(_com_DataReceived);
                        _com.PinChanged += new SerialPinChangedEventHandler(_com_PinChanged);
                    }

                    if (_com != null && !_com.IsOpen)
                    {
                        try
                        {
                            // A failed Open throws and is swallowed, and the IsOpen check below
                            // decides the outcome; the 200 ms pause only follows a successful
                            // open.
                            _com.Open();
                            Thread.Sleep(200);
                        }
                        catch
                        {
                        }

                        if (_com != null && _com.IsOpen)
                        {
                            // OnConnected fires on each pass that opens a closed port, not only on
                            // the first.
                            OnConnected();
                        }
                    }

                    // A port that would not open is disposed and dropped, so the next pass, 3
                    // seconds later, builds a fresh one; OnDisconnected is raised on each such
                    // failed pass.
                    if (_com != null && !_com.IsOpen)
                    {
                        _com.Close();
                        _com.Dispose();
                        _com = null;

                        OnDisconnected();
                    }
                }

                if (!_liveThreadStop)
                {
                    Thread.Sleep(3000);
                }
            }
        }

        private void _com_PinChanged(object sender, SerialPinChangedEventArgs e)
        {
            if (_com == null)
                return;

        }

        private void _com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            SerialPort com = _com;
            if (com == null || com.IsOpen == false)
                return;

            // Each loop reads one CRLF-terminated line; a read that times out or fails is
            // swallowed, and the loop tries again while bytes remain.
            while (com.IsOpen && com.BytesToRead > 0)
            {
                try
                {
                    string rcv = "";
                    lock (_lock)
                    {
                        rcv = _com.ReadLine();
                    }
                    // Only the last comma-separated field is reported, e.g. "01,-55,E2001234"
                    // gives "E2001234"; a line with no comma is reported whole.
                    string[] items = rcv.Split(new char[] { ',' });
                    if (items.Length > 0)
                    {
                        OnFindTag(items[items.Length - 1]);
                    }
                }
                catch
                {

                }
            }
        }
        #endregion
    }
}
