/*
 * Talks to a device over TCP port 1024 at the address given to Start(string, int). A background
 * thread retries the connection every 1.5 s while not connected; when stopped, it shuts the socket
 * and raises OnDisconnected. An asynchronous receive chain gathers bytes until the socket has
 * nothing more available, then treats them as one message with a leading and a trailing frame
 * byte. Messages starting "DA" become tag IDs for OnFindTag, and some forms are acknowledged with
 * "OK" through SendData. The thread and the receive callback share _connected, and either may
 * clear it when the link ends.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Net;
using System.Net.Sockets;

namespace SynoLin
{
    public class SecurityLocker : HandyClass
    {
        bool _connected;
        string _ipaddress;
        Thread _liveCheckThread;
        volatile bool _liveThreadStop;
        private IPEndPoint _ipEndPoint;
        private Socket _socket;

        object _lock = new object();

        /// <summary>
        /// Carries the socket, a 1 KB read buffer and the bytes gathered so far through each
        /// BeginReceive.
        /// </summary>
        private class AsyncStateObject
        {
            public Socket Socket;
            public byte[] ReceiveBuffer;
            public MemoryStream ReceivedData;
            public AsyncStateObject(Socket soc)
            {
                Socket = soc;
                ReceiveBuffer = new byte[1024];
                ReceivedData = new MemoryStream();
            }
        }

        public SecurityLocker() : base()
        {
        }

        public override void Start(int port)
        {
            
        }

        public void Start(string ipaddress, int pow)
        {
            if (_connected)
            {
                return;
            }

            _ipaddress = ipaddress;

            // A live thread is reused: clearing the flag keeps it running, so repeated Starts do
            // not create a second loop.
            if (_liveCheckThread == null || !_liveCheckThread.IsAlive)
            {
                _liveCheckThread = new Thread(liveCheck);
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }
            else
            {
                _liveThreadStop = false;
            }
        }

        public override void Stop()
        {
            if (_liveCheckThread != null)
            {
                if (_liveCheckThread.IsAlive)
                {
                    _liveThreadStop = true;
                    // Join has no timeout; the loop notices the flag within one 1.5 s sleep and
                    // then does the socket teardown itself.
                    _liveCheckThread.Join();
                }
            }
        }

        void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    if (!_connected)
                    {
                        try
                        {
                            // An unparsable address string makes Parse throw; the catch turns that
                            // into another retry.
                            if (Open(IPAddress.Parse(_ipaddress), 1024))
                            {
                                _connected = true;
                                OnConnected();
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                if (!_liveThreadStop)
                {
                    Thread.Sleep(1500);
                }
            }
            // Runs once the loop ends, so a Stop while connected closes the socket and raises
            // OnDisconnected.
            if (_connected)
            {
                _connected = false;
                if (_socket != null)
                {
                    _socket.Shutdown(SocketShutdown.Both);
                    _socket.Close();
                    _socket = null;
                }
                OnDisconnected();
            }
        }

        public override void SendData(string data)
        {
            lock (_lock)
            {
                // Example: "OK" goes out as 0x02 0x4F 0x4B 0x03. This requires Open to have
                // created _socket.
                byte[] buff = Encoding.ASCII.GetBytes(data);
                byte[] sendD = new byte[buff.Length + 2] ;
                sendD[0] = 0x02;
                Array.Copy(buff, 0, sendD, 1, buff.Length);
                sendD[sendD.Length - 1] = 0x03;
                _socket.Send(sendD);
            }
        }

        public override void SendIndex(int index)
        {
        }

        private bool Open(IPAddress ipAddress, int portNum)
        {
            _ipEndPoint = new IPEndPoint(ipAddress, portNum);
            _socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream,ProtocolType.Tcp);
            
            if (_socket != null && _ipEndPoint != null)
            {
                try
                {
                    _socket.Connect(_ipEndPoint);
                }
                catch (Exception)
                {
                    // On failure the new socket is closed and false is returned, leaving
                    // _connected false so liveCheck retries.
                    _socket.Close();
                    return false;
                }
            }
                
            AsyncStateObject stateObject = new AsyncStateObject(_socket);
            // Starts the receive chain; each callback issues the next BeginReceive with the same
            // state object.
            _socket.BeginReceive(stateObject.ReceiveBuffer, 0, stateObject.ReceiveBuffer.Length, SocketFlags.None, ReceiveDataCallback, stateObject);
            return true;
        }

        private void ReceiveDataCallback(IAsyncResult iAsync_result)
        {
            AsyncStateObject stateObject = (AsyncStateObject)iAsync_result.AsyncState;
            int receivedDataLength = 0;
            try
            {
                receivedDataLength = stateObject.Socket.EndReceive(iAsync_result);
            }
            catch (ObjectDisposedException)
            {
                // Closing the socket from Stop lands here, after liveCheck has already cleared
                // _connected and raised the event.
                if (_connected)
                {
                    _connected = false;
                    OnDisconnected();
                }
                return;
            }
            catch (SocketException)
            {
                stateObject.Socket.Close();
                if (_connected)
                {
                    _connected = false;
                    OnDisconnected();
                }
                return;
            }

            if (receivedDataLength > 0)
            {
                stateObject.ReceivedData.Write(stateObject.ReceiveBuffer, 0, receivedDataLength);
                // A burst counts as one message once nothing more is waiting on the socket.
                if (stateObject.Socket.Available == 0)
                {
                    byte[] datas = stateObject.ReceivedData.ToArray();
                    if (datas.Length > 4)
                    {

                        // Drops the first and last byte before matching; the check above requires
                        // at least 5 bytes, so S has at least 3 characters.
                        string S = Encoding.ASCII.GetString(datas, 1, datas.Length - 2);
                        if (S.Substring(0,3).Equals("DAC") && S.Length == 19)
                        {
                            // The 16 characters after "DAC" are reversed in pairs. Example:
                            // "DAC0102030405060708" reports "DAC0807060504030201". No "OK" is sent
                            // for this form.
                            OnFindTag(
                                "DAC" +
                                S.Substring(17, 2) +
                                S.Substring(15, 2) +
                                S.Substring(13, 2) +
                                S.Substring(11, 2) +
                                S.Substring(9, 2) +
                                S.Substring(7, 2) +
                                S.Substring(5, 2) +
                                S.Substring(3, 2));
                        }
                        else if (S.Substring(0,3).Equals("DAN") && S.Length == 25)
                        {
                            SendData("OK");
                            // Reports only the first 7 characters, including the "DAN" prefix.
                            OnFindTag(S.Substring(0, 7));
                        }
                        else if (S.Substring(0,2).Equals("DA"))
                        {
                            SendData("OK");
                            string[] tags = S.Split(',');
                            // The first field loses its first 5 characters. Any field of exactly
                            // 22 characters then yields its characters 4 to 19 reversed in pairs;
                            // for example, "1122334455667788" becomes "8877665544332211".
                            tags[0] = tags[0].Length >= 5 ? tags[0].Substring(5) : string.Empty;
                            for (int i = 0; i < tags.Length; i++)
                            {
                                if (tags[i].Length == 22)
                                {
                                    OnFindTag(
                                        tags[i].Substring(18, 2) +
                                        tags[i].Substring(16, 2) +
                                        tags[i].Substring(14, 2) +
                                        tags[i].Substring(12, 2) +
                                        tags[i].Substring(10, 2) +
                                        tags[i].Substring(8, 2) +
                                        tags[i].Substring(6, 2) +
                                        tags[i].Substring(4, 2));
                                }
                            }
                        }
                    }
                    stateObject.ReceivedData.Close();//close memory stream
                    // A fresh stream for the next message; the state object itself is kept.
                    stateObject.ReceivedData = new MemoryStream();
                }
                stateObject.Socket.BeginReceive(stateObject.ReceiveBuffer, 0, stateObject.ReceiveBuffer.Length, SocketFlags.None, ReceiveDataCallback, stateObject);
            }
            else
            {
                // Zero bytes means the peer closed the connection; clearing _connected lets
                // liveCheck reconnect on its next pass.
                stateObject.Socket.Close();
                if (_connected)
                {
                    _connected = false;
                    OnDisconnected();
                }
            }
        }
    }
}
