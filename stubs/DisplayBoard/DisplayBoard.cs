// Stand-in for a display board on TCP (replaces the board's Ethernet/WiFi port, default 21967), 127.0.0.1 only.
// Takes frames ESC .. ETX checksum (checksum = sum of the bytes ESC..ETX & 0x7F), rejects bad checksums,
// keeps the accepted frames and the texts on show (cleared by resets), and answers the echo request
// (command 'y', data 'e' + text) with ESC text ETX checksum, as DisplayBoardManager.CommTest expects.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DisplayBoardStandIn
{
    public class DisplayBoard : IDisposable
    {
        public const byte ESC = 0x1B;
        public const byte ETX = 0x03;
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private readonly TcpListener _listener;
        private readonly List<byte[]> _frames = new List<byte[]>();
        private readonly Dictionary<string, string> _shown = new Dictionary<string, string>();

        public DisplayBoard(int port)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        public int Port
        {
            get { return ((IPEndPoint)_listener.LocalEndpoint).Port; }
        }

        /// <summary>Accepted frames, ESC through checksum</summary>
        public byte[][] Frames
        {
            get { lock (_frames) return _frames.ToArray(); }
        }

        /// <summary>Frames dropped for a wrong checksum</summary>
        public int Rejected { get; private set; }

        /// <summary>Texts on show: position (row address + column, or "x,y") -> text</summary>
        public Dictionary<string, string> Shown
        {
            get { lock (_frames) return new Dictionary<string, string>(_shown); }
        }

        /// <summary>Waits (bounded) until at least count frames were accepted</summary>
        public bool WaitFrames(int count, int timeoutMs)
        {
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMs);
            while (Frames.Length < count)
            {
                if (DateTime.Now > end) return false;
                Thread.Sleep(10);
            }
            return true;
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        private void AcceptLoop()
        {
            try
            {
                while (true)
                {
                    TcpClient client = _listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                NetworkStream stream = client.GetStream();
                List<byte> frame = null;
                int sum = 0;
                bool checkNext = false;
                byte[] buf = new byte[4096];
                int n;
                try
                {
                    while ((n = stream.Read(buf, 0, buf.Length)) > 0)
                    {
                        for (int i = 0; i < n; i++)
                        {
                            byte b = buf[i];
                            if (frame == null)
                            {
                                if (b == ESC) { frame = new List<byte> { b }; sum = b; }
                                continue;
                            }
                            if (checkNext)
                            {
                                checkNext = false;
                                if (b == (sum & 0x7F))
                                {
                                    frame.Add(b);
                                    Accept(frame.ToArray(), stream);
                                    frame = null;
                                    continue;
                                }
                                // Not the checksum: if a new frame starts here the last one was bad,
                                // otherwise the ETX was a data byte of a binary frame
                                if (b == ESC)
                                {
                                    Reject(frame);
                                    frame = new List<byte> { b }; sum = b;
                                    continue;
                                }
                            }
                            frame.Add(b);
                            sum += b;
                            if (b == ETX) checkNext = true;
                        }
                    }
                }
                catch (Exception) { }
                if (frame != null) Reject(frame);
            }
        }

        private void Reject(List<byte> frame)
        {
            lock (_frames) Rejected++;
            Console.WriteLine("Board: rejected frame of {0} bytes (checksum)", frame.Count);
        }

        // body = bytes between ESC and ETX
        private void Accept(byte[] frame, NetworkStream stream)
        {
            byte[] body = frame.Skip(1).Take(frame.Length - 3).ToArray();
            string text = Latin1.GetString(body);
            lock (_frames)
            {
                _frames.Add(frame);
                // Text frame: row address, command letter, data. Graphic frame: X(2) Y(2) command
                // operation font align update data (X high byte is below 4, never a letter).
                if (body.Length >= 2 && body[1] >= 'A')
                {
                    char command = text[1];
                    if (command == 'r' || command == 'R')
                        _shown.Clear();
                    else if (command == 'S' && body.Length >= 4)
                        _shown[text.Substring(0, 1) + text.Substring(2, 2)] = text.Substring(4);
                }
                else if (body.Length >= 9 && (body[4] == 'S' || body[4] == 'H'))
                {
                    string data = body[4] == 'H' ? Encoding.Unicode.GetString(body, 9, body.Length - 11) : text.Substring(9);
                    _shown[BitConverter.ToUInt16(body, 0) + "," + BitConverter.ToUInt16(body, 2)] = data;
                }
            }
            Console.WriteLine("Board: frame {0}", Printable(text));

            if (body.Length >= 3 && body[1] == 'y' && body[2] == 'e')
                Send(stream, body.Skip(3).ToArray());
        }

        private static void Send(NetworkStream stream, byte[] data)
        {
            byte[] frame = new byte[data.Length + 3];
            frame[0] = ESC;
            data.CopyTo(frame, 1);
            frame[frame.Length - 2] = ETX;
            frame[frame.Length - 1] = (byte)(frame.Sum(b => (int)b) & 0x7F);
            stream.Write(frame, 0, frame.Length);
        }

        private static string Printable(string text)
        {
            return new string(text.Select(c => c >= ' ' && c < 0x7F ? c : '.').ToArray());
        }
    }
}
