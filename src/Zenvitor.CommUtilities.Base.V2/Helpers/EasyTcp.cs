/*
 * Sends and receives text over TCP, one message per connection, on top of TcpListener and
 * TcpClient. StartListen binds a listener, by default on the loopback address and a random unused
 * port, and starts an asynchronous accept; DoAccept reads each connection until the sender closes
 * it, decodes the bytes as UTF-8, posts OnDataReceived to the SynchronizationContext captured in
 * StartListen, then starts the next accept. SendData opens a new connection for every message,
 * writes the UTF-8 bytes, closes the connection and raises OnDataSent on the calling thread. The
 * close is what ends a message, so each connection carries exactly one message. Failures are
 * logged through LogHelper and not rethrown.
 */
using Newtonsoft.Json;
using System;
using System.Net;
using System.Net.Sockets;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;

namespace Zenvitor.CommUtilities.Base.V2.Helpers
{
    public class EasyTcp
    {
        #region Event
        public delegate void OnDataReceivedEventHandler(EndPoint sender, string data);
        /// <summary>
        /// Raised through the SynchronizationContext captured by StartListen, not on the socket
        /// thread, with the sender's remote endpoint and the decoded text.
        /// </summary>
        public event OnDataReceivedEventHandler OnDataReceived;

        public delegate void OnDataSentEventHandler(EndPoint sender, string data);
        /// <summary>
        /// Raised on the thread that called SendData, only after the bytes were written and the
        /// connection closed.
        /// </summary>
        public event OnDataSentEventHandler OnDataSent;
        #endregion

        #region Private Field
        /// <summary>
        /// Set before the listener is created, so Port reports the chosen port even when binding
        /// later fails.
        /// </summary>
        private int m_port;
        /// <summary>
        /// True only when both Start and the first BeginAcceptTcpClient succeeded.
        /// </summary>
        private bool m_is_listening;
        private TcpListener m_listener = null;
        private SynchronizationContext m_synchronization_context;
        #endregion

        #region Public Properties
        public int Port
        {
            get
            {
                return this.m_port;
            }
        }
        public bool IsListening
        {
            get
            {
                return this.m_is_listening;
            }
        }
        #endregion

        #region Public Methods
        public void StartListen()
        {
            // An empty address falls back to loopback and a port of 0 to a random unused port.
            StartListen(string.Empty, 0);
        }

        public void StartListen(string hostAdress, int hostPort)
        {
            // Captured here and used by DoAccept to post OnDataReceived. When StartListen runs on
            // a thread with no SynchronizationContext a default one is used, which posts to the
            // thread pool.
            m_synchronization_context = SynchronizationContext.Current ?? new SynchronizationContext();

            if (hostPort <= 0)
            {
                hostPort = Utils.GetRandomUnusedPort();
            }

            if (string.IsNullOrEmpty(hostAdress))
            {
                hostAdress = IPAddress.Loopback.ToString();
            }
            this.m_port = hostPort;
            try
            {
                // IPAddress.Parse accepts only a literal address, not a host name; a parse failure
                // is logged and leaves m_listener unset.
                this.m_listener = new TcpListener(IPAddress.Parse(hostAdress), hostPort);
            }
            catch(Exception ex)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
            }

            m_is_listening = false;

            try
            {
                this.m_listener.Start();
                // The listener itself is passed as the async state, and DoAccept casts it back to
                // end the accept.
                this.m_listener.BeginAcceptTcpClient(DoAccept, this.m_listener);
                m_is_listening = true;
            }
            catch (Exception ex)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
            }
        }

        public void StopListen()
        {
            try
            {
                // Stopping makes the pending accept complete with ObjectDisposedException, which
                // DoAccept logs and then returns without starting another accept.
                this.m_listener.Stop();
            }
            catch (Exception ex)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
            }
        }

        public void SendData(object obj, int remotePort)
        {
            if (obj != null)
            {
                // A null object sends nothing and raises no event; any other object is sent as
                // JSON to the loopback address.
                this.SendData(JsonConvert.SerializeObject(obj), IPAddress.Loopback.ToString(), remotePort);
            }
        }

        public void SendData(string txt, string remoteAddress, int remotePort)
        {
            TcpClient client = new TcpClient();
            IPAddress remoteIP = IPAddress.Loopback;

            try
            {
                // A literal IP is connected directly; any other string is treated as a host name
                // and resolved by Connect.
                if (IPAddress.TryParse(remoteAddress, out remoteIP))
                {
                    client.Connect(remoteIP, remotePort);
                }
                else
                {
                    client.Connect(remoteAddress, remotePort);
                }

                // Read before Close, because the endpoint is needed for OnDataSent after the
                // socket is closed.
                EndPoint endpoint = client.Client.RemoteEndPoint;
                byte[] bytes = Encoding.UTF8.GetBytes(txt);
                client.NoDelay = true;
                client.GetStream().Write(bytes, 0, bytes.Length);
                // Closing the stream is the end-of-message signal that the receiver's CopyTo waits
                // for.
                client.GetStream().Close();
                client.Close();

                if(this.OnDataSent != null)
                {
                    OnDataSent(endpoint, txt);
                }
            }
            catch (Exception ex)
            {
                // A connect or write failure is logged and OnDataSent is not raised.
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Accept callback. It reads one message, posts it to the captured context, then starts the
        /// next accept. A read error is logged and the next accept is still started. Any other
        /// exception before the re-arm at the end stops accepting, and it is only logged.
        /// </summary>
        private void DoAccept(IAsyncResult ar)
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                TcpClient client = null;
                EndPoint remoteEndPoint = null;
                EndPoint locationEndPoint = null;

                try
                {
                    client = ((TcpListener)ar.AsyncState).EndAcceptTcpClient(ar);
                    // Each read may wait at most 5000 ms.
                    client.ReceiveTimeout = 5000;
                    remoteEndPoint = client.Client.RemoteEndPoint;
                    locationEndPoint = client.Client.LocalEndPoint;
                }
                catch (ObjectDisposedException ex)
                {
                    LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
                    // Returning without re-arming ends the accept loop.
                    return;
                }

                try
                {
                    // Reads until the sender closes the connection. ReceiveTimeout bounds each
                    // read, so a client that connects and sends nothing fails after the timeout.
                    // The whole message is decoded at once, so no UTF-8 character is split.
                    MemoryStream received = new MemoryStream();
                    client.GetStream().CopyTo(received);

                    sb.Append(Encoding.UTF8.GetString(received.ToArray()));
                    client.Close();
                }
                catch (TimeoutException ex)
                {
                    LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
                    client.Close();
                    this.m_listener.BeginAcceptTcpClient(DoAccept, this.m_listener);
                    return;
                }
                catch (Exception ex)
                {
                    LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
                    client.Close();
                    this.m_listener.BeginAcceptTcpClient(DoAccept, this.m_listener);
                    return;
                }

                // Post only queues the delivery; the handler is checked when the callback runs on
                // the context, so a handler attached after receipt still gets the message.
                this.m_synchronization_context.Post(state =>
                {
                    EasyTcpModel tcpModel = state as EasyTcpModel;
                    if (this.OnDataReceived != null && tcpModel != null)
                    {
                        this.OnDataReceived(tcpModel.Remote, tcpModel.Data);
                    }
                }, new EasyTcpModel { Remote = remoteEndPoint, Data = sb.ToString() });

                // The next accept starts only after this message is read and posted, so
                // connections are read one at a time and others wait in the listener's backlog.
                this.m_listener.BeginAcceptTcpClient(DoAccept, this.m_listener);
            }
            catch (Exception ex)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, ex.ToString());
            }
        }
        #endregion
    }

    /// <summary>
    /// Carries the remote endpoint and the text as the Post state from DoAccept to the
    /// OnDataReceived callback.
    /// </summary>
    public class EasyTcpModel
    {
        public EndPoint Remote;
        public string Data;
    }
}
