/*
 * Talks to a networked tag reader over TCP port 502 and reports each newly seen tag once until it
 * goes unseen for about 3 seconds. Start launches liveCheck, which connects and pings every second
 * until a reply marks the link connected, and purges stale tags. Open starts an asynchronous
 * receive whose callback, ReceiveDataCallback, answers each response with the next command.
 * Polling requested before the link is up waits in _pollingStart until the connection completes. A
 * receive failure closes the socket and saves the polling state so the next connection resumes it.
 * SendData wraps every command in the same 7-byte header.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SynoLin
{
    public class V780 : HandyClass
    {
        #region Fields
        private object _lock = new Object();
        private Hashtable _tagList = new Hashtable();
        private List<byte> _receiveData = new List<byte>();

        // Connect flag
        private bool _connected = false;

        // Live Check Thread
        private Thread _liveCheckThread;
        private volatile bool _liveThreadStop;

        // Polling 명령 저장 flag
        private bool _pollingStart; 
        /// <summary>
        /// _polling makes each tag result trigger the next read command; _pollingStart holds a
        /// polling request until the connection reply arrives.
        /// </summary>
        private bool _polling;
        #endregion

        // IP 주소
        private string _ipaddress;
        // RF Power
        private int _pow;
        #region "전역변수"
        IPEndPoint _ipEndPoint;
        Socket _socket;
        private class AsyncStateObject
        {
            public Socket Socket;
            public Byte[] ReceiveBuffer;
            /// <summary>
            /// Received bytes pile up here until the socket has nothing more pending, and the whole
            /// block is then parsed as one response.
            /// </summary>
            public MemoryStream ReceivedData;

            public AsyncStateObject(Socket soc)
            {
                Socket = soc;
                // 서버로 부터 전송된 데이터를 이 버퍼에 바이트 단위로 저장
                ReceiveBuffer = new Byte[1024];
                // 서버로 부터 전송된 데이터 중 Byte[]형태로 누적되어 저장되는 객체
                ReceivedData = new MemoryStream();
            }
        }
        IPEndPoint _ipEndPoint_subscribe;
        Socket _socket_subscribe;
        #endregion

        #region Constructor
        public V780()
        {
        }
        #endregion

        public override void SendData(string data)
        {
        }

        public override void SendIndex(int index)
        {
            //not supported
        }

        public override void Start(int port)
        {
        }

        public void Start(string ipaddress, int pow)
        {
            // Once connected, a repeated Start changes nothing, not even the address or power.
            if (_connected)
                return;

            _ipaddress = ipaddress;
            _pow = pow;

            // Live Check Start
            if (_liveCheckThread == null)
            {
                _liveCheckThread = new Thread(new ThreadStart(liveCheck));
                _liveCheckThread.IsBackground = true;
                _liveThreadStop = false;
                _liveCheckThread.Start();
            }

        }
        public override void Stop()
        {
            // Live Check Thread End
            if (_liveCheckThread != null && _liveCheckThread.IsAlive)
            {
                _liveThreadStop = true;
                // Join has no timeout, so Stop blocks until liveCheck finishes its current pass
                // and sleep and sees the flag.
                _liveCheckThread.Join();
            }
            _liveCheckThread = null;

            // Runs after the join, so liveCheck has already shut the socket down while _connected
            // was still true.
            if (_connected)
            {
                _connected = false;
                this.OnDisconnected();
                this._tagList.Clear();
            }
        }

        #region Public Method : Polling Control
        public void PollingStart()
        {
            if (!_connected)
            {
                // Remembered and started from ReceiveDataCallback when the connection reply
                // arrives.
                _pollingStart = true;
                return;
            }

            // Clearing the list makes every tag in range report again on the first results.
            lock (_tagList) _tagList.Clear();
            _pollingStart = false;
            _polling = true;

            //4. Tag Hopper 무한 시작
            SendData(new byte[] { 0x64, 0x00, 0x03, 0x00, 0x02 });
        }
        public void PollingStop()
        {
            // No stop command is sent; clearing _polling only keeps ReceiveDataCallback from
            // requesting the next read.
            _polling = false;

            if (!_connected)
                return;

            lock (_tagList) _tagList.Clear();
        }
        #endregion

        #region Private Method : Ethernet PortLinker 통신부
        /// <summary>
        /// PortLinker 연결 Live Check Thread
        /// </summary>
        private void liveCheck()
        {
            while (!_liveThreadStop)
            {
                lock (_lock)
                {
                    // Until a 0x10 reply sets _connected, every pass pings again, on the socket
                    // that is still connected or on a new one.
                    if (!_connected)
                    {
                        try
                        {
                            // IPAddress.Parse throws on a malformed address; the catch swallows it
                            // and the pass repeats a second later.
                            if ((_socket != null && _socket.Connected) || Open(IPAddress.Parse(_ipaddress), 502))
                            {
                                // PortLinker에 ping(0x03d0) 전송
                                SendData(new byte[] { 0x03, 0xd0, 0x00, 0x00, 0x10 });
                            }
                        }
                        catch
                        {
                        }
                    }

                    // Tags unseen for over 3000 ms are dropped and will raise OnFindTag again when
                    // next read; keys are collected first because the Hashtable cannot change
                    // while enumerated.
                    lock (_tagList)
                    {
                        if (_tagList.Count > 0)
                        {
                            List<string> deleteList = new List<string>();
                            foreach (string tag in _tagList.Keys)
                            {
                                if (Environment.TickCount - (int)_tagList[tag] > 3000)
                                {
                                    deleteList.Add(tag);
                                }
                            }

                            foreach (string delete in deleteList)
                            {
                                _tagList.Remove(delete);
                            }
                        }
                    }
                }

                if (!_liveThreadStop)
                {
                    Thread.Sleep(1000);
                }
            }

            // Runs once after the loop; the socket is shut down only if the connection reply had
            // arrived.
            if (_connected && _socket != null)
            {
                _socket.Shutdown(SocketShutdown.Both);
                _socket.Close();
                _socket = null;
            }
        }
        private void SendData(byte[] data)
        {
            // PortLinker에서는 index영역 이후 페이로드 길이를 0x00ff byte로 처리 함
            lock (_lock)
            {
                // Taken under _lock so sends from liveCheck and the receive callback don't
                // interleave. Header: four zero bytes, a big-endian length counting the 0xFF byte
                // plus the data, then 0xFF; the 5-byte ping gives 00 00 00 00 00 06 FF and the
                // ping, 12 bytes.
                byte[] Buffer = new byte[data.Length + 7];

                Buffer[0] = 0x00;
                Buffer[1] = 0x00;
                Buffer[2] = 0x00;
                Buffer[3] = 0x00;
                Buffer[4] = (byte)((data.Length + 1) / 256);
                Buffer[5] = (byte)((data.Length + 1) % 256);
                Buffer[6] = 0xFF;

                Array.Copy(data, 0, Buffer, 7, data.Length);
                _socket.Send(Buffer);
            }
        }
        private bool Open(IPAddress ipAddress, int portNum)
        {
            // Each call makes a new socket and replaces _socket; on a failed connect it returns
            // false without starting a receive.
            _ipEndPoint = new IPEndPoint(ipAddress, portNum);
            _socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

            // Connect
            if (_socket != null && _ipEndPoint != null)
            {
                try
                {
                    _socket.Connect(_ipEndPoint);
                }
                catch (Exception)
                {
                    return false;
                }
            }

            // Receive
            AsyncStateObject state = new AsyncStateObject(_socket);
            // Receiving starts only after a successful connect, and ReceiveDataCallback rearms it
            // after each block.
            _socket.BeginReceive(state.ReceiveBuffer, 0, state.ReceiveBuffer.Length, SocketFlags.None, ReceiveDataCallback, state);
            return true;
        }

        /// <summary>
        /// 포트링커의 TCP/IP 연결 소켓에 전송된 RFID 태그 정보 수신하는 콜백 함수
        /// </summary>
        /// <param name="iAsync_result"></param>
        private void ReceiveDataCallback(IAsyncResult iAsync_result)
        {
            try
            {
                AsyncStateObject state = iAsync_result.AsyncState as AsyncStateObject;
                int byteRead = 0;
                try
                {
                    //포트링커 패킷 수신
                    byteRead = state.Socket.EndReceive(iAsync_result);
                }
                catch (ObjectDisposedException)
                {
                    //재연결 시도
                    _pollingStart = _polling;
                    // _pollingStart takes the current polling state before PollingStop clears it,
                    // so polling resumes after the next connection reply.
                    PollingStop();
                    state.Socket.Close();

                    _connected = false;
                    OnDisconnected();

                    return;
                }
                catch (SocketException)
                {
                    //재연결 시도
                    _pollingStart = _polling;
                    PollingStop();
                    state.Socket.Close();

                    _connected = false;
                    OnDisconnected();

                    return;
                }

                if (byteRead > 0)
                {
                    //전송 받은 패킨 저장(이전 명령에 대한)
                    state.ReceivedData.Write(state.ReceiveBuffer, 0, byteRead);

                    // Available of 0 is taken as the end of a response, so a response whose
                    // remaining bytes arrive later is parsed in parts.
                    if (state.Socket.Available == 0)
                    {
                        //현재 패킷 전송 종료 상태(이전 명령에 대한 send_complete)
                        byte[] receive_data = state.ReceivedData.ToArray();
                        state.ReceivedData.Close();
                        state.ReceivedData = new MemoryStream();

                        // Byte 7 is the first byte after the header. For reply 0x03, byte 8 = 0x18
                        // leads straight to the read command, and any other value sends the
                        // initialization command with power byte 27 - _pow, e.g. pow 20 sends 7.
                        if (receive_data.Length > 8 && receive_data[7] == 0x03)
                        {
                            //Ping 체크 로직
                            if (receive_data[8] == 0x18)
                            {
                                // Start
                                SendData(new byte[] { 0x64, 0x00, 0x03, 0x00, 0x02 });
                            }
                            else
                            {
                                // 초기화 명령
                                SendData(new byte[] { 0x10, 0xc1, 0x00, 0x00, 0x02, 0x04, 0x00, (byte)(27 - _pow), 0x00, 0x1b });
                            }
                        }
                        // Only a 0x10 reply sets _connected; until then liveCheck keeps pinging
                        // every second.
                        if (receive_data.Length > 7 && receive_data[7] == 0x10)
                        {
                            //연결 완료
                            _connected = true;
                            this.OnConnected();

                            //Polling Start
                            if (_pollingStart)
                            {
                                this.PollingStart();
                            }
                        }
                        else if (receive_data.Length > 11 && receive_data[7] == 0x64)
                        {
                            // 태그 인식 결과 처리
                            for (int i = 0; i < receive_data[11]; i++)
                            {
                                // Byte 11 gives the record count, and records are 68 bytes apart;
                                // record i is used only if the data reaches byte 79 + 68i. Example
                                // length: record byte 14 = 0x30 masks to 0x30, shifts to 6, times
                                // 2 gives 12 EPC bytes from offset 16, which is 24 hex characters.
                                if ((i * 68) + 80 > receive_data.Length)
                                    break;
                                //태그 사이즈를 검출하는 수식
                                int iByteCount = ((receive_data[(i * 68) + 14] & 0xf8) >> 3) * 2; //시작비트부터 32bit 홀수 단위의 pc+crc bit까지의 길이

                                //태그 데이터 추출
                                string strEPC = BitConverter.ToString(receive_data, 16 + (i * 68), iByteCount).Replace("-", "");
                                // RSSI is read in machine byte order from record bytes 78 and 79.
                                short nRssi = BitConverter.ToInt16(receive_data, (i * 68) + 78);

                                lock (_tagList)
                                {
                                    // A known tag only refreshes its timestamp; only a first
                                    // sighting raises OnFindTag.
                                    if (_tagList.ContainsKey(strEPC))
                                    {
                                        _tagList[strEPC] = Environment.TickCount;
                                    }
                                    else
                                    {
                                        _tagList.Add(strEPC, Environment.TickCount);
                                        this.OnFindTag(strEPC);
                                    }
                                }
                            }

                            // polling 명령 처리
                            if (_polling)
                            {
                                // Each tag result requests the next read, so polling runs as a
                                // request-reply loop until _polling is cleared or a reply fails to
                                // arrive.
                                SendData(new byte[] { 0x64, 0x00, 0x03, 0x00, 0x02 });
                            }
                        }
                        else if (receive_data.Length > 7 && receive_data[7] == 0xe4)
                        {
                            //하트 비트 Signal
                            SendData(new byte[] { 0x03, 0xd9, 0x00, 0x00, 0x0c });

                        }
                    }

                    // 응답 패킷 수신을 위해 Callback 수행
                    state.Socket.BeginReceive(state.ReceiveBuffer, 0, state.ReceiveBuffer.Length, SocketFlags.None, ReceiveDataCallback, state);
                }
                else
                {
                    //재연결 시도
                    _pollingStart = _polling;
                    // Zero bytes read means the peer closed the connection; it is handled like the
                    // exceptions above.
                    PollingStop();
                    state.Socket.Close();

                    _connected = false;
                    OnDisconnected();
                }
            }
            catch (Exception)
            {
                // A failed send or a throwing tag handler ends the receive loop, so the link is
                // dropped as above and the live check connects again.
                _pollingStart = _polling;
                PollingStop();
                ((AsyncStateObject)iAsync_result.AsyncState).Socket.Close();

                _connected = false;
                OnDisconnected();
            }
        }
        #endregion
    }
}
