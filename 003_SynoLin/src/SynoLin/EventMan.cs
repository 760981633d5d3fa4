/*
 * Hands reader events from any thread to the thread that constructed EventMan. The PutEvent
 * methods wrap Connected, Disconnected or FindTag data in a TagEventArgs and queue it in a
 * ReceiveChannel. A background thread started by Start takes them in order and raises the matching
 * public event through a hidden Control's Invoke. A queued null raises nothing: Stop and Clear use
 * it only to wake the waiting thread.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using FenbeLor;

namespace SynoLin
{
    public class EventMan
    {
        private bool _eventThreadStop;
        private Thread _eventThread;
        private ReceiveChannel _eventChannel = new ReceiveChannel();
        private volatile bool _clearEvent;
        private ISynchronizeInvoke _invokeSync;

        /// <summary>
        /// The hidden control binds Invoke to this constructor's thread, so that thread must run a
        /// message loop or each dispatch blocks.
        /// </summary>
        public EventMan()
        {
            Control control = new Control();
            control.CreateControl();
            IntPtr whandle = control.Handle;
            _invokeSync = control;
        }
        public event EventHandler Connected;
        public event EventHandler Disconnected;
        public event DorlatixHandyEventHandler FindTag;

        public void Start()
        {
            _eventThread = new Thread(new ThreadStart(this.EventThread));
            _eventThread.IsBackground = true;
            _eventThreadStop = false;
            _eventThread.Start();
        }

        /// <summary>
        /// The null only wakes a thread blocked in takeRequest. The loop exits after the item it is
        /// handling, and events still queued are not raised.
        /// </summary>
        public void Stop()
        {
            _eventThreadStop = true;
            _eventChannel.putRequest(null);
        }

        /// <summary>
        /// Drops every pending event: the dispatch thread skips the item it takes while _clearEvent
        /// is set, empties the queue and resets the flag. Does nothing before Start or after Stop.
        /// </summary>
        public void Clear()
        {
            if (_eventThread == null || _eventThreadStop)
            {
                return;
            }
            _clearEvent = true;
            _eventChannel.putRequest(null);
        }

        public void PutEventConnected(object sender)
        {
            TagEventArgs tArgs = new TagEventArgs();
            tArgs.eventType = TagEventArgs.EventType.CONNECTED;
            tArgs.sender = sender;
            _eventChannel.putRequest(tArgs);
        }

        public void PutEventDisconnected(object sender)
        {
            TagEventArgs tArgs = new TagEventArgs();
            tArgs.eventType = TagEventArgs.EventType.DISCONNECTED;
            tArgs.sender = sender;
            _eventChannel.putRequest(tArgs);
        }

        public void PutEventFindTag(object sender, DorlatixHandyEventArgs e)
        {
            TagEventArgs tArgs = new TagEventArgs();
            tArgs.eventType = TagEventArgs.EventType.FINDTAG;
            tArgs.sender = sender;
            tArgs.e = e;
            _eventChannel.putRequest(tArgs);
        }

        /// <summary>
        /// Invoke is synchronous, so each event waits for its handlers on the UI thread before the
        /// next one is taken, which keeps them in order.
        /// </summary>
        private void EventThread()
        {
            while (!_eventThreadStop)
            {
                TagEventArgs tArgs = _eventChannel.takeRequest();
                if (tArgs != null && !_clearEvent)
                {
                    switch (tArgs.eventType)
                    {
                        case TagEventArgs.EventType.CONNECTED:
                            if (Connected != null)
                            {
                                _invokeSync.Invoke(Connected, new object[] { tArgs.sender, null });
                            }
                            break;
                        case TagEventArgs.EventType.DISCONNECTED:
                            if (Disconnected != null)
                            {
                                _invokeSync.Invoke(Disconnected, new object[] { tArgs.sender, null });
                            }
                            break;
                        case TagEventArgs.EventType.FINDTAG:
                            if (FindTag != null)
                            {
                                _invokeSync.Invoke(FindTag, new object[] { tArgs.sender, tArgs.e });
                            }
                            break;
                        default:
                            break;
                    }
                }
                if (_clearEvent)
                {
                    _eventChannel.clearRequest();
                    _clearEvent = false;
                }
            }
        }

        private class TagEventArgs
        {
            public enum EventType
            {
                CONNECTED = 1,
                DISCONNECTED = 2,
                FINDTAG = 3,
                LOSTTAG = 4,
            }
            public EventType eventType;
            public object sender;
            public DorlatixHandyEventArgs e;
        }

        /// <summary>
        /// Unbounded FIFO with an AutoResetEvent that wakes its consumer.
        /// </summary>
        private class ReceiveChannel
        {
            private readonly Queue requestQueue = new Queue();
            private readonly object lockObject = new object();
            private AutoResetEvent autoEvent = new AutoResetEvent(false);

            public void putRequest(TagEventArgs request)
            {
                try
                {
                    Monitor.Enter(lockObject);
                    requestQueue.Enqueue(request);
                }
                catch
                {
                }
                finally
                {
                    Monitor.Exit(lockObject);
                }
                // Set after releasing the lock. An AutoResetEvent keeps at most one pending
                // signal, so puts made while the consumer is busy are found by the count check
                // rather than by waiting.
                autoEvent.Set();
            }

            public TagEventArgs takeRequest()
            {
                // Waits only when the queue looks empty. A signal left from earlier puts lets it
                // return at once; Dequeue on an empty queue then throws inside the try, and null
                // is returned just as for a wake-up marker.
                if (requestQueue.Count <= 0)
                {
                    autoEvent.WaitOne();
                }

                TagEventArgs request = null;
                try
                {
                    Monitor.Enter(lockObject);
                    request = requestQueue.Dequeue() as TagEventArgs;
                }
                catch
                {
                }
                finally
                {
                    Monitor.Exit(lockObject);
                }
                return request;
            }

            public void clearRequest()
            {
                lock (lockObject)
                {
                    requestQueue.Clear();
                }
            }
        }
    }
}
