/*
 * Keeps a TCP link to one host and port: a time-limited connect, raw or text writes, and reads
 * that wait at most about a millisecond. Connect sets up the client and stream that SendData and
 * Fill use, and Disconnect drops both along with any bytes not yet taken. NumReceivedBytes and
 * ReceivedText call Fill to load _pending, while ReceivedBytes only hands over and clears it.
 */
using System;
using System.Net.Sockets;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// TCP client link to a display board (Ethernet / WiFi)
    /// </summary>
    public class CClientSocket
    {
        private readonly string _host;
        private readonly int _port;
        private TcpClient _client;
        private NetworkStream _stream;
        /// <summary>
        /// Bytes from one read by Fill that have not been handed over yet. The field is null when
        /// nothing waits and is never an empty array, because Fill stores a buffer only after
        /// reading at least one byte.
        /// </summary>
        private byte[] _pending;

        public CClientSocket(string host, int port)
        {
            _host = host;
            _port = port;
        }

        /// <summary>
        /// Last connection or transfer error
        /// </summary>
        public string ErrorMessage
        {
            get;
            private set;
        }

        public bool Connected
        {
            get { return _client != null && _client.Connected; }
        }

        public bool Connect(TimeSpan timeout)
        {
            ErrorMessage = "";
            _client = new TcpClient();
            try
            {
                IAsyncResult result = _client.BeginConnect(_host, _port, null, null);
                // The wait is bounded by timeout. If it runs out, false is returned without
                // calling EndConnect.
                if (!result.AsyncWaitHandle.WaitOne(timeout))
                {
                    ErrorMessage = "Connection timed out";
                    return false;
                }
                // EndConnect throws when the attempt failed, for example when the connection was
                // refused. The catch turns that into false and puts the exception message in
                // ErrorMessage.
                _client.EndConnect(result);
                _stream = _client.GetStream();
                return true;
            }
            catch (Exception ex)
            {
                ErrorMessage = ex.Message;
                return false;
            }
        }

        public void Disconnect()
        {
            if (_client != null)
                _client.Close();
            _client = null;
            _stream = null;
            _pending = null;
        }

        public void SendText(string text)
        {
            byte[] data = Helper.TextEncoding.GetBytes(text);
            SendData(data, data.Length);
        }

        public void SendData(byte[] data, int length)
        {
            // This needs a successful Connect first, since _stream is null before it and after
            // Disconnect.
            _stream.Write(data, 0, length);
        }

        /// <summary>
        /// Number of bytes received and not yet taken with ReceivedBytes
        /// </summary>
        public int NumReceivedBytes
        {
            get
            {
                // Once bytes wait, Fill reads nothing more until ReceivedBytes takes them, so the
                // count covers a single read and not a running total.
                Fill();
                return _pending == null ? 0 : _pending.Length;
            }
        }

        /// <summary>
        /// The bytes counted by NumReceivedBytes (each byte is handed over once), null if none
        /// </summary>
        public byte[] ReceivedBytes
        {
            get
            {
                // Fill is not called here, so this returns only what an earlier NumReceivedBytes
                // or ReceivedText loaded. A second call returns null.
                byte[] data = _pending;
                _pending = null;
                return data;
            }
        }

        public string ReceivedText
        {
            get
            {
                Fill();
                byte[] data = ReceivedBytes;
                return data == null ? "" : Helper.TextEncoding.GetString(data);
            }
        }

        // Takes what the socket holds, waiting up to 1 ms for data
        private void Fill()
        {
            if (_pending != null || _client == null)
                return;
            Socket socket = _client.Client;
            // Poll waits up to 1000 microseconds. A socket that reports readable while Available
            // is 0 has been closed by the peer, and nothing is read in that case.
            if (!socket.Poll(1000, SelectMode.SelectRead) || socket.Available == 0)
                return;
            // The buffer is sized to the bytes already queued, so 12 waiting bytes give a 12-byte
            // buffer. Read may return fewer, and Resize then trims the buffer to the count
            // actually read.
            byte[] buffer = new byte[socket.Available];
            int read = _stream.Read(buffer, 0, buffer.Length);
            if (read > 0)
            {
                Array.Resize(ref buffer, read);
                _pending = buffer;
            }
        }
    }
}
