/*
 * Drives display boards by turning high-level requests into command frames and writing them over a
 * serial port, a TCP socket (Ethernet or WiFi endpoint) or an output file. Row-addressed commands
 * are framed by Helper.PrepareCommand. Graphical commands take a header from
 * Helper.GetStartBuffer, built from the current StartX, StartY, BinaryOperation, Font, Alignment
 * and DontUpdate, then add the payload, ETX and a 7-bit checksum. Every write passes through Send
 * to a protocol-specific writer, and each writer calls OpenConnection first while the Connected
 * flag is false. Receive polls the same transport and accumulates bytes until ParseReceivedData
 * finds a frame whose checksum matches. Each transport has its own lock object, and property
 * values are read when a command is sent, not stored per command.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Net;
using System.Text;
using System.Threading;
using System.Collections;
using System.Net.Sockets;
using System.Diagnostics;
using System.Reflection;
using System.Drawing;
using System.Runtime.CompilerServices;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// Implements IDisposable so that Dispose closes the transport selected by
    /// CommunicationProtocol.
    /// </summary>
    public class DisplayBoardManager : IDisposable
    {
        #region ===== Members =====

        /// <summary>
        /// Specify the Row Address to send Commands
        /// </summary>
        private const string ROW_ADDRESS_ALL = " ";
        /// <summary>
        /// Guards every read and write on _serialComPort, so a receive loop and a send never touch
        /// the port at the same moment.
        /// </summary>
        private object _serialLock = new object();
        /// <summary>
        /// Guards socket sends and the whole of ReceiveEth's polling loop, so a send waits until a
        /// pending receive returns or times out.
        /// </summary>
        private object _socketLock = new object();
        /// <summary>
        /// Serialises writes to _streamFileout when several threads send in FileOut mode.
        /// </summary>
        private object _fileoutLock = new object();
        /// <summary>
        /// Created by OpenFileOut and flushed and closed by CloseFileOut; it stays null until the
        /// first FileOut connection.
        /// </summary>
        private FileStream _streamFileout = null;
        private SerialPort _serialComPort = new SerialPort();
        /// <summary>
        /// Created per connection by OpenIpPort and set back to null when connecting fails or
        /// CloseIpPort runs.
        /// </summary>
        private CClientSocket clientSocket = null;
        /// <summary>
        /// Held while clientSocket is created or torn down, separate from _socketLock, which covers
        /// traffic on an existing socket.
        /// </summary>
        private object clientSocketSyncLock = new object();

        /// <summary>
        /// Communication protocol top use
        /// </summary>
        private CommunicationProtocol _protocol;

        /// <summary>
        /// Starts as ROW_ADDRESS_ALL, so the overloads without a rowAddress parameter address the
        /// same target as the brightness and network commands until RowAddress is changed.
        /// </summary>
        private string _rowAddress = ROW_ADDRESS_ALL;

        /// <summary>
        /// Read by OpenSerialPort only when the port is opened; changing BaudRate while the port is
        /// open has no effect until it is reopened.
        /// </summary>
        private int _baudrate = 9600;
        private string _portName = "";

        // Ethernet IP Address or Host Name
        private string _ethIpAddress;

        // Ethernet Socket Tcp Port
        private int _ethPortNumber = 21967;

        // Wifi IP Address or Host Name
        private string _wifiIpAddress;

        // Wifi Socket Tcp Port
        private int _wifiPortNumber = 21968;
        #endregion
              
        #region ===== Ctor =====

        /// <summary>
        /// Opens no connection; the first send or receive, or an explicit OpenConnection call, does
        /// that. It assigns Techonology, the spelling GetDimension reads.
        /// </summary>
        public DisplayBoardManager(Technology technology, 
                                   Model model, 
                                   CommunicationProtocol communicationProtocol)
        {
            this.Techonology = technology;
            this.Model = model;
            this.CommunicationProtocol = communicationProtocol;
        }
        #endregion

        #region ===== Properties =====

        public static string Release
        {
            // GetExecutingAssembly returns the assembly that contains this class, so this reports
            // the library's own version, not the calling application's.
            get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(); }
        }

        /// <summary>
        /// Current technology
        /// </summary>
        public Technology Techonology
        {
            get;
            set;
        }

        public Technology Technology
        {
            get;
            set;
        }

        /// <summary>
        /// Current model of connected display board
        /// </summary>
        public Model Model
        {
            get;
            set;
        }

        public CommunicationProtocol CommunicationProtocol
        {
            get { return _protocol; }
            set { _protocol = value; }
        }

        public string RowAddress
        {
            get { return _rowAddress; }
            set { _rowAddress = value; }
        }

        public int BaudRate
        {
            get { return _baudrate; }
            set { _baudrate = value; }
        }

        public string PortName
        {
            get { return _portName; }
            set { _portName = value; }
        }

        public string EthIPAddress
        {
            get { return _ethIpAddress; }
            set { _ethIpAddress = value; }
        }

        public int EthPortNumber
        {
            get { return _ethPortNumber; }
            set { _ethPortNumber = value; }
        }

        public string WifiIPAddress
        {
            get { return _wifiIpAddress; }
            set { _wifiIpAddress = value; }
        }

        public int WifiPortNumber
        {
            get { return _wifiPortNumber; }
            set { _wifiPortNumber = value; }
        }

        /// <summary>
        /// Used only to build error messages; OpenIpPort chooses its endpoint directly. Serial and
        /// FileOut get an empty string here.
        /// </summary>
        private string IPAddress
        {
            get
            {
                switch (CommunicationProtocol)
                {
                    case CommunicationProtocol.Ethernet:
                        return this.EthIPAddress;
                    case CommunicationProtocol.WIFI:
                        return this.WifiIPAddress;
                    default:
                        return "";
                }
            }
        }

        /// <summary>
        /// Counterpart of IPAddress for error messages; returns 0 for protocols without a TCP port.
        /// </summary>
        private int TcpPortNumber
        {
            get
            {
                switch (CommunicationProtocol)
                {
                    case CommunicationProtocol.Ethernet:
                        return this.EthPortNumber;
                    case CommunicationProtocol.WIFI:
                        return this.WifiPortNumber;
                    default:
                        return 0;
                }
            }
        }

        /// <summary>
        /// Get and set the name of output file (with extension)
        /// </summary>
        public string FilenameOut
        {
            get;
            set;
        }

        /// <summary>
        /// Specific for FileOut protocol
        /// </summary>
        public bool Connected
        {
            // Set to true by OpenConnection only after the transport opened, and to false by
            // CloseConnection. Every writer and receiver checks this flag, not the real port or
            // socket state, when deciding whether to open.
            get;
            set;
        }

        /// <summary>
        /// Only for IP protocol
        /// Specific to pass Rx data to XAML
        /// </summary>
        private string ReceivedText
        {
            get;
            set;
        }

        #endregion

        #region ===== Public Methods =====

        #region Common

        /// <summary>
        /// The date is reduced to midnight first, then sent as day, month, two-digit year and
        /// weekday number. For example, 5 March 2025 gives the year field "2025".Substring(2, 2) =
        /// "25". A year below 1000 has fewer than four digits, so Substring throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private void SetDate(string rowAddress, DateTime date, Days day)
        {
            const string COMMAND = "d";
            date = date.Date;
            string data = Helper.ComposeCommand(Helper.PadLeft(date.Day, 2),
                                                Helper.PadLeft(date.Month, 2),
                                                date.Year.ToString().Substring(2, 2),
                                                ((int)day).ToString());
            this.SendCommand(rowAddress, COMMAND, data);
        }

        private void SetDate(string rowAddress, DateTime date)
        {
            // The weekday is derived from the date through Helper.DayOfWeek2Days, so the caller
            // cannot send a date that disagrees with its weekday.
            Days dayOfWeek = Helper.DayOfWeek2Days(date.DayOfWeek);
            SetDate(rowAddress, date, dayOfWeek);
        }

        public void SetDate(DateTime date)
        {
            Days dayOfWeek = Helper.DayOfWeek2Days(date.DayOfWeek);
            SetDate(this.RowAddress, date, dayOfWeek);
        }

        public void SetDate()
        {
            // Uses local time from DateTime.Now and sends it to RowAddress.
            SetDate(DateTime.Now);
        }

        public void ShowDate(string rowAddress, int column, DateFormat format)
        {
            const string COMMAND = "A";
            string intFormat = ((int)format).ToString();
            // The column goes through Helper.PadLeft with width 2, and the format is sent as the
            // decimal text of its enum value, not as a raw character as the graphical ShowDate
            // overload does.
            string data = Helper.ComposeCommand(Helper.PadLeft(column, 2), intFormat);

            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void DisableDate(string rowAddress, int column)
        {
            // Disabling is the same "A" command with DateFormat.Disable as the format value.
            this.ShowDate(rowAddress, column, DateFormat.Disable);
        }

        public void SetClock1(string rowAddress, int hour, int minute, int second, int hundredths)
        {
            const string COMMAND = "M";
            // Each of the four time parts goes through Helper.PadLeft with width 2. Values are not
            // range-checked here.
            string data = Helper.ComposeCommand( Helper.PadLeft(hour, 2),
                                                 Helper.PadLeft(minute, 2),
                                                 Helper.PadLeft(second, 2),
                                                 Helper.PadLeft(hundredths, 2));
            this.SendCommand(rowAddress, COMMAND, data);
        }

        public void SetClock1(int hour, int minute, int second, int hundredths)
        {
            this.SetClock1(this.RowAddress, hour, minute, second, hundredths);
        }

        public void SetClock1()
        {
            DateTime now = DateTime.Now;
            // Milliseconds are divided by 10 with integer division to get hundredths: 437 ms gives
            // 43.
            this.SetClock1(now.Hour, now.Minute, now.Second, now.Millisecond / 10);
        }

        public void ShowClock1(string rowAddress, int column, TimeFormat format)
        {
            const string COMMAND = "N";
            string data = Helper.ComposeCommand( Helper.PadLeft(column, 2), 
                                                 ((int)format).ToString());
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void ShowClock1(int column, TimeFormat format)
        {
            this.ShowClock1(this.RowAddress, column, format);
        }
        public void DisableClock1(string rowAddress, int column)
        {
            this.ShowClock1(rowAddress, column, TimeFormat.Disable);
        }

        public void SetClock2(string rowAddress, int hour, int minute, int second, int hundredths, bool pauseSensitive)
        {
            // The command letter's case selects the variant: "C" when pauseSensitive is true, "c"
            // otherwise. The data layout is the same as SetClock1.
            string COMMAND = pauseSensitive ? "C" : "c";
            string data = Helper.ComposeCommand(Helper.PadLeft(hour, 2),
                                                Helper.PadLeft(minute, 2),
                                                Helper.PadLeft(second, 2),
                                                Helper.PadLeft(hundredths, 2));
            this.SendCommand(rowAddress, COMMAND, data);
        }

        public void SetClock2(int hour, int minute, int second, int hundredths, bool pauseSensitive)
        {
            this.SetClock2(this.RowAddress, hour, minute, second, hundredths, pauseSensitive);
        }
        public void SetClock2(bool pauseSensitive)
        {
            DateTime now = DateTime.Now;
            // Same hundredths derivation as SetClock1(): Millisecond / 10 truncates, so 999 ms
            // gives 99.
            this.SetClock2(now.Hour, now.Minute, now.Second, now.Millisecond / 10, pauseSensitive);
        }

        public void ShowClock2(string rowAddress, int column, TimeFormat format)
        {
            // Same layout as ShowClock1 but with command "T", so each clock's display position and
            // format are set independently.
            const string COMMAND = "T";
            string data = Helper.ComposeCommand( Helper.PadLeft(column, 2),
                                                 ((int)format).ToString());
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void ShowClock2(int column, TimeFormat format)
        {
            this.ShowClock2(this.RowAddress, column, format);
        }

        public void DisableClock2(string rowAddress, int column)
        {
            this.ShowClock2(rowAddress, column, TimeFormat.Disable);
        }

        public void WriteString(string rowAddress, int column, string message)
        {
            // Longer text is cut to its first 81 characters before framing, without any warning.
            if (message.Length > 81)
                message = message.Substring(0, 81);

            const char command = 'S'; 

            // The frame is written in three Send calls: header, text bytes, then ETX and the
            // checksum. Each call reaches the transport separately.
            byte[] buffer = Helper.GetStartBuffer(command, rowAddress, column);

            byte[] data = Helper.String2ByteArray(message);
            // The checksum adds Helper.CheckSum of the header and of the text, plus the ETX value,
            // then keeps the low 7 bits. For example, a total of 300 gives 300 & 0x7F = 44.
            int checkSum = Helper.CheckSum(buffer) +
                           Helper.CheckSum(data) + Helper.ETX;
            checkSum &= 0x7F;
            byte[] chkSum = new byte[] { Helper.ETX, (byte)checkSum };
            this.Send(buffer);
            this.Send(data);
            this.Send(chkSum);
        }

        public void WriteString(int column, string message)
        {
            this.WriteString(this.RowAddress, column, message);
        }

        public void WriteString(string message)
        {
            // With a Unicode font the literals 0, 0 convert to ushort, so this calls the graphical
            // WriteString at pixel (0, 0). Otherwise it calls WriteString(int, string), which
            // sends to RowAddress at column 0.
            if (IsUnicode)
                WriteString(0, 0, message);
            else 
                WriteString(0, message);
        }

        public void WriteRunningString(string rowAddress, 
                                       int column, 
                                       int involvedColumns, 
                                       int delay, 
                                       string message)
        {
            // Text is cut to 255 characters here, while WriteString allows 81.
            if (message.Length > 255)
                message = message.Substring(0, 255);

            // Zero is accepted for both involvedColumns and delay, although the exception messages
            // say "> 0".
            if (involvedColumns < 0 || involvedColumns > 81)
                throw new DispBoardException("Involved Columns must be >0 and <=81");

            if (delay < 0 || delay > 999)
                throw new DispBoardException("Delay must be >0 and <1000");

            // Only the first character of rowAddress goes into the frame, so an empty string
            // throws IndexOutOfRangeException. The column and column-count fields are read as
            // exactly two characters, and the delay as three.
            char[] address = rowAddress.ToCharArray();
            const char command = 'O'; 

            char[] startColumn = Helper.PadLeft(column, 2).ToCharArray();
            
            char[] colsNumber = Helper.PadLeft(involvedColumns, 2).ToCharArray();
           
            char[] LSB_MSB_Delay = Helper.PadLeft(delay, 3).ToCharArray();
    
            // Unlike the other row commands, this frame is built inline with ESC as its first
            // byte. ESC is therefore counted in the checksum below, the same sum that
            // ParseReceivedData checks on incoming frames.
            byte[] buffer = new byte[]{ Helper.ESC, (byte)address[0], 
                                        (byte)command, 
                                        (byte)startColumn[0], 
                                        (byte)startColumn[1], 
                                        (byte)colsNumber[0],
                                        (byte)colsNumber[1],
                                        (byte)LSB_MSB_Delay[0],
                                        (byte)LSB_MSB_Delay[1],
                                        (byte)LSB_MSB_Delay[2]};
            byte[] data = Helper.String2ByteArray(message);
            int checkSum = Helper.CheckSum(buffer) +
                           Helper.CheckSum(data) + Helper.ETX;
            checkSum &= 0x7F;
            byte[] chkSum = new byte[] { Helper.ETX, (byte)checkSum };
            this.Send(buffer);
            this.Send(data);
            this.Send(chkSum);
        }

        public void WriteRunningString(int column, int involvedColumns, int delay, string message)
        {
            this.WriteRunningString(this.RowAddress, column, involvedColumns, delay, message);
        }

        /// <summary>
        /// Abort Command in a running text too, returning to a steady text
        /// </summary>
        /// <param name="rowAddress"></param>
        public void StopRunningString(string rowAddress)
        {
            const string COMMAND = "o";
            const string data = "";
            // The "o" command is sent with empty data.
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void StopRunningString()
        {
            this.StopRunningString(this.RowAddress);
        }

        public void SelfTimingPrinterString(string rowAddress, string messageRow1, string messageRow2)
        {
            // Each printer row is cut to 35 characters independently before the two rows are
            // joined into one data string.
            if (messageRow1.Length > 35)
                messageRow1 = messageRow1.Substring(0, 35);
            if (messageRow2.Length > 35)
                messageRow2 = messageRow2.Substring(0, 35);

            const string COMMAND = "p";
            string data = Helper.ComposeCommand(messageRow1, messageRow2);
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void SelfTimingPrinterString(string  messageRow1, string messageRow2)
        {
            this.SelfTimingPrinterString(this.RowAddress, messageRow1, messageRow2);
        }

        public void StrongReset(string rowAddress)
        {
            const string COMMAND = "r";
            // Sent with empty data through the two-argument SendCommand. "r" and "R", below,
            // differ only in the letter's case.
            this.SendCommand(rowAddress, COMMAND);
        }
        public void StrongReset()
        {
            this.StrongReset(this.RowAddress);
        }

        public void WeakReset(string rowAddress)
        {
            const string COMMAND = "R";
            this.SendCommand(rowAddress, COMMAND);
        }
        public void WeakReset()
        {
            this.WeakReset(this.RowAddress);
        }
        #endregion

        #region Internal Program

        public void SetPause(string rowAddress, int delay)
        {
            // Accepts 0 to 99999 inclusive, the largest value that fits the five-character field
            // built next.
            if (delay < 0 || delay > 99999)
                throw new DispBoardException("Delay for Pause must be >= 0 and <= 99999");

            const string COMMAND = "D";
            string data = Helper.PadLeft(delay, 5);
            this.SendCommand(rowAddress, COMMAND, data);
        }

        public void SetPause(int delay)
        {
            this.SetPause(this.RowAddress, delay);
        }

        public void ExecuteProgram(string rowAddress, int programNumber)
        {
            // Program numbers 0 to 15 are accepted, sent in a two-character field.
            if (programNumber < 0 || programNumber > 15)
                throw new DispBoardException("Program Number must be 0...15");

            const string COMMAND = "P";
            string data = Helper.PadLeft(programNumber, 2);
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void ExecuteProgram(int programNumber)
        {
            this.ExecuteProgram(this.RowAddress, programNumber);
        }

        public void UserProgramStart(string rowAddress, int pageNumber)
        {
            // The page number is sent as plain ToString() text, not padded as in
            // UserProgramExecute. The "B" command follows in a separate frame, so the order of the
            // two calls must be kept.
            const string COMMAND1 = "a";
            this.SendCommand(rowAddress, COMMAND1, pageNumber.ToString());

            const string COMMAND2 = "B";
            this.SendCommand(rowAddress, COMMAND2);
        }
        public void UserProgramStart(string rowAddress)
        {
            // Defaults to page 1.
            this.UserProgramStart(rowAddress, 1);
        }
        public void UserProgramStart()
        {
            this.UserProgramStart(this.RowAddress);
        }

        /// <summary>
        /// Sends only the "K" command, with no page data. It is paired with UserProgramStart by the
        /// caller; nothing here checks the pairing.
        /// </summary>
        public void UserProgramEnd(string rowAddress)
        {
            const string COMMAND = "K";
            this.SendCommand(rowAddress, COMMAND);
        }
        public void UserProgramEnd()
        {
            this.UserProgramEnd(this.RowAddress);
        }

        public void UserProgramExecute(string rowAddress, int programPage)
        {
            // Pages 1 to 50 are accepted. The page is selected with "a" and then run with "P" and
            // the value 1, the same frame ExecuteProgram(1) sends.
            if (programPage < 1 || programPage > 50)
                throw new DispBoardException("Program Page Number must be 1...50");

            const string COMMAND1 = "a";
            string page = Helper.PadLeft(programPage, 2);
            this.SendCommand(rowAddress, COMMAND1, page);

            const string COMMAND2 = "P";
            string execRoutine = Helper.PadLeft(1, 2);
            this.SendCommand(rowAddress, COMMAND2, execRoutine);
        }
        public void UserProgramExecute(int programPage)
        {
            this.UserProgramExecute(this.RowAddress, programPage);
        }
        public void UserProgramExecute()
        {
            this.UserProgramExecute(this.RowAddress, 1);
        }

        public void EntryPointLabel(string rowAddress, int labelName)
        {
            // A label is a single digit, 0 to 9, so width 1 is enough.
            if (labelName < 0 || labelName > 9)
                throw new DispBoardException("Label name must be an integer between 0 and 9");

            const string COMMAND = "E";
            string data = Helper.PadLeft(labelName, 1);
            this.SendCommand(rowAddress, COMMAND, data);
        }
        public void EntryPointLabel(int labelName)
        {
            this.EntryPointLabel(this.RowAddress, labelName);
        }

        public void LoopGoto(string rowAddress, int labelName, int numberOfLoops)
        {
            if (labelName < 0 || labelName > 9)
                throw new DispBoardException("Label name must be an integer between 0 and 9");
            // Counts above 99 are capped to fit the two-character field. Negative counts are not
            // checked.
            if (numberOfLoops > 99)
                numberOfLoops = 99;

            const string COMMAND = "L";
            string data = Helper.ComposeCommand(Helper.PadLeft(labelName, 1),
                                                Helper.PadLeft(numberOfLoops, 2));
            this.SendCommand(rowAddress, COMMAND, data);
        }

        public void LoopGoto(int labelName, int numberOfLoops)
        {
            this.LoopGoto(this.RowAddress, labelName, numberOfLoops);
        }

        public void SetupInternalProgramParameter(string rowAddress, string parameter, int value)
        {
            const string COMMAND = "s";
            string data = "";

            // The match is case-sensitive, so "S" and "s" are distinct accepted parameters. "F",
            // "H" and "l" use a seven-character value field, and every other listed letter uses
            // three. Any other letter throws before anything is sent.
            switch (parameter)
            {
                case "A":
                case "B":
                case "C":
                case "D":
                case "I":
                case "E":
                    data = Helper.PadLeft(value, 3);
                    break;

                case "F":
                    data = Helper.PadLeft(value, 7);
                    break;

                case "L":
                case "M":
                case "U":
                case "G":
                    data = Helper.PadLeft(value, 3);
                    break;

                case "H":
                    data = Helper.PadLeft(value, 7);
                    break;
                case "u":
                case "S":
                case "s":
                case "d":
                case "N":
                    data = Helper.PadLeft(value, 3);
                    break;
                case "l":
                    data = Helper.PadLeft(value, 7);
                    break;
                default:
                    throw new DispBoardException("Parameter not allowed");
            }
            // The parameter letter is placed ahead of its padded value. For example, "A" with
            // value 5 combines "A" with Helper.PadLeft(5, 3).
            string commandParams = Helper.ComposeCommand(parameter, data);
            this.SendCommand(rowAddress, COMMAND, commandParams);
        }

        public void SetupInternalProgramParameter(string parameter, int value)
        {
            this.SetupInternalProgramParameter(this.RowAddress, parameter, value);
        }

        public void SendCaptureFile(string filePath)
        {
            // Send RESET command
            if (!string.IsNullOrEmpty(filePath) && File.Exists(filePath))
            {
                // The reset goes to RowAddress first, then the file's bytes are written unchanged
                // as one raw block, with no framing or checksum added.
                this.StrongReset();

                this.Send(File.ReadAllBytes(filePath));
            }
        }

        #endregion

        #region Private Area

        public DotDimension GetDimension()
        {
            // Reads Techonology, the property the constructor sets. PIX boards give 56×11 for
            // Model.SM and 90×24 otherwise; any other technology gives 96×16 for SM and 128×32
            // otherwise.
            if (this.Techonology == Technology.PIX)
            {
                if (this.Model == Model.SM)
                    return new DotDimension(56, 11);
                else
                    return new DotDimension(90, 24);
            }

            if (this.Model == Model.SM)
                return new DotDimension(96, 16);
            else
                return new DotDimension(128, 32);
        }

        public DotDimension GetDimension(int nrOfRows, int nrOfColumns)
        {
            // Scales one board's size by the grid. For example, a non-PIX SM board in 2 rows and 3
            // columns gives 96×3 = 288 wide and 16×2 = 32 high.
            DotDimension dim = this.GetDimension();
            dim.Width = dim.Width * nrOfColumns;
            dim.Height = dim.Height * nrOfRows;
            return dim;
        }

        /// <summary>
        /// TEST scope
        /// </summary>
        public bool CommTest(string testStr, int timeout)
        {
            byte[] data = new byte[0];

            // The echo request "y" carries "e" followed by testStr and goes to ROW_ADDRESS_ALL
            // regardless of RowAddress.
            this.SendCommand(ROW_ADDRESS_ALL, "y", "e" + testStr);

            // Frames whose payload differs from testStr are skipped and another Receive begins
            // with the full timeout. The total wait can therefore exceed timeout, and it ends with
            // false at the first Receive that gets nothing.
            do
            {
                if (!Receive(ref data, timeout))
                    return false;
            }
            while (Encoding.ASCII.GetString(data) != testStr);

            return true;
        }

        public void Dispose()
        {
            // Closes the transport for the current protocol before dropping the references to the
            // port, socket and stream.
            this.CloseConnection();
            clientSocket = null;
            _serialComPort = null;
            _streamFileout = null;
        }

        public bool Receive(ref byte[] data, int timeout)
        {
            bool status = false;
            // Serial, Ethernet and WIFI are the only protocols that can receive; FileOut and any
            // other value throw.
            switch (this.CommunicationProtocol)
            {
                case CommunicationProtocol.Serial:
                    try
                    {
                        status = ReceiveSerial(ref data, timeout);
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }
                    
                    break;

                case CommunicationProtocol.Ethernet:
                case CommunicationProtocol.WIFI:
                    {
                        try
                        {
                            status = ReceiveEth(ref data, timeout);
                        }
                        catch (Exception ex)
                        {
                            throw ex;
                        }
                        break;
                    }
                default:
                    throw new Exception("Used communication protocol does not support to receive data");
            }
            return status;
        }

        private bool ReceiveSerial(ref byte[] data, int timeout)
        {
            // Opens lazily, like the send path, so a receive can be the first operation on the
            // manager.
            if (!this.Connected)
                this.OpenConnection();
            
            Stopwatch watch = Stopwatch.StartNew();
            byte[] buf = new byte[255];
            int dataBufLen = 0;
            // With timeout 0 the while loop never ends on time and runs until a frame parses.
            // Exceptions such as a read timeout are swallowed and the read is retried.
            _serialComPort.ReadTimeout = timeout;

            while (timeout == 0 || watch.ElapsedMilliseconds < timeout)
            {
                try
                {

                    int len = 0;
                    lock (_serialLock)
                    {
                        // Each read appends after the bytes already held, and the whole
                        // accumulated prefix is parsed from the start every time, so a frame split
                        // across reads is still found.
                        len = _serialComPort.Read(buf, dataBufLen, buf.Length - dataBufLen);
                    }
                    
                    if (len > 0)
                    {
                        dataBufLen += len;
                        if (ParseReceivedData(buf, dataBufLen, ref data))
                            return true;

                        // When all 255 bytes are filled without a valid frame, the bytes are
                        // thrown away and collection restarts from empty.
                        if (dataBufLen >= buf.Length)
                        {
                            buf = new byte[255];
                            dataBufLen = 0;
                        }
                    }
                }
                catch (Exception)
                {
                    // Timeout is expired - accepted exception
                }
            }
            return false;
        }

        private bool ReceiveEth(ref byte[] data, int timeout)
        {
            if (!this.Connected)
                this.OpenConnection();

            Stopwatch watch = Stopwatch.StartNew();

            // The lock is held for the entire wait, so SendCommandEth blocks until this returns.
            lock (_socketLock)
            {
                byte[] allRxBytes = new byte[0];

                // Unlike ReceiveSerial, a timeout of 0 skips the loop and returns false at once.
                while (watch.ElapsedMilliseconds < timeout)
                {
                    try
                    {
                        if (clientSocket != null && clientSocket.Connected)
                        {
                            // Each pass appends NumReceivedBytes bytes from the socket's
                            // ReceivedBytes to allRxBytes and re-parses everything gathered so
                            // far. Nothing is appended while the socket is null or not Connected;
                            // the loop keeps polling until the timeout.
                            int numReceivedBytes = clientSocket.NumReceivedBytes;
                            byte[] receivedBytes = clientSocket.ReceivedBytes;

                            if (receivedBytes != null)
                            {
                                Array.Resize<byte>(ref allRxBytes, allRxBytes.Length + numReceivedBytes);
                                Array.Copy(receivedBytes, 0, allRxBytes, allRxBytes.Length - numReceivedBytes, numReceivedBytes);

                                if (ParseReceivedData(allRxBytes, allRxBytes.Length, ref data))
                                    return true;

                                // Once more than 1024 bytes gather without a valid frame, the
                                // buffer is reset to empty.
                                if (allRxBytes.Length > 1024)
                                {
                                    allRxBytes = new byte[0];
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure is rethrown as DispBoardException naming host and port, with
                        // the original exception as its inner exception.
                        throw new DispBoardException(
                            "Error reading on IP Port " + IPAddress + ":" + TcpPortNumber, ex);
                    }

                }
            }
            return false;
        }

        private bool ParseReceivedData(byte[] buf, int len, ref byte[] data)
        {
            // j holds the index of the first ESC and cs sums every byte after it, including ETX.
            // Bytes before the first ESC are ignored.
            int j = -1, cs = 0;
            for (int i = 0; i < len; i++)
            {
                if (j == -1)
                {
                    if (buf[i] == Helper.ESC)
                        j = i;
                }
                else
                {
                    cs += buf[i];
                    // An ETX counts only when a checksum byte follows it. A buffer that ends on
                    // ETX returns false, so the caller keeps reading.
                    if (buf[i] == Helper.ETX && i + 1 < len)
                    {
                        // ESC is added so the sum matches the sender's, which includes the ESC
                        // header byte. For example, ESC, 0x41, 0x42, ETX, c is valid when (0x41 +
                        // 0x42 + ETX + ESC) & 0x7F equals c.
                        cs += Helper.ESC;
                        // data is assigned before the check, so the caller's array is overwritten
                        // even when the checksum fails. On a mismatch the scan continues and the
                        // checksum byte is added to cs like any other byte.
                        data = Helper.ExtractBytes(buf, j + 1, i - 1);
                        if ((byte)(cs & 0x7F) == buf[i + 1])
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        private void SendCommand(string rowAddress, string command)
        {
            // Commands without parameters are sent with an empty data string.
            this.SendCommand(rowAddress, command, string.Empty);
        }

        private void SendCommand(string rowAddress, string command, string data)
        {
            byte[] val;
            // Helper.PrepareCommand builds the whole frame, so a row command goes out in a single
            // Send, unlike the three-part graphical frames.
            val = Helper.PrepareCommand(rowAddress, command, data);
            this.Send(val);
        }

        private void SendCommand(char command, ushort startX, ushort startY, byte[] data)
        {
            // The header reflects the manager's current graphic settings at call time. This is why
            // DrawArea and SetEmulationTextFont change a property briefly around a send.
            byte[] buffer = Helper.GetStartBuffer(command, startX, startY,
                                                    this.BinaryOperation,
                                                    this.Font,
                                                    this.Alignment,
                                                    this.DontUpdate);
            int checkSum = Helper.CheckSum(buffer) +
                           Helper.CheckSum(data) + Helper.ETX;
            checkSum &= 0x7F;
            this.Send(buffer);
            
            // A null payload is skipped, so the frame is header followed by ETX and checksum.
            if (data != null)
                this.Send(data);

            byte[] chkSum = new byte[] { Helper.ETX, (byte)checkSum };
            this.Send(chkSum);
        }

        private void SendCommand(char command, ushort startX, ushort startY, string data, bool isUnicode)
        {
            byte[] buffer = Helper.GetStartBuffer(command, startX, startY,
                                                    this.BinaryOperation,
                                                    this.Font,
                                                    this.Alignment,
                                                    this.DontUpdate);
            byte[] dataBytes = Helper.String2ByteArray(data, isUnicode);
            int checkSum = Helper.CheckSum(buffer) +
                           Helper.CheckSum(dataBytes) + Helper.ETX;
            // For Unicode text the two-byte U_ETX terminator is added to the checksum.
            if (isUnicode)
                checkSum += Helper.CheckSum(Helper.U_ETX);
            checkSum &= 0x7F;

            this.Send(buffer);

            // The payload, and for Unicode the U_ETX terminator, are written only when data is
            // non-empty; the ETX and checksum pair is always written.
            if (!string.IsNullOrEmpty(data))
            {
                this.Send(dataBytes);
                if (isUnicode)
                    this.Send(Helper.U_ETX);
                
            }

            byte[] chkSum = new byte[] { Helper.ETX, (byte)checkSum };
            this.Send(chkSum);
        }

        private void SendCommand(char command, ushort startX, ushort startY, string data)
        {
            this.SendCommand(command, startX, startY, data, false);
        }

        private void SendCommand(char command, string data)
        {
            // Uses the StartX and StartY properties as the position.
            this.SendCommand(command, this.StartX, this.StartY, data);
        }

        private void SendCommand(char command, byte[] data)
        {
            this.SendCommand(command, this.StartX, this.StartY, data);
        }
        /// <summary>
        /// SENDING/RECEIVING STRINGs
        /// </summary>
        /// <param name="command"></param>
        private void Send(string command)
        {
            // Protocols not listed here fall through the switch, so nothing is written and no
            // error is raised.
            switch (this.CommunicationProtocol)
            {
                case CommunicationProtocol.Serial:
                    try
                    {
                        this.SendCommandSerial(command);
                    }
                    catch (Exception ex) { throw ex; }

                    break;

                case CommunicationProtocol.Ethernet:
                case CommunicationProtocol.WIFI:
                    {
                        try
                        {
                            this.SendCommandEth(command);
                        }
                        catch (Exception ex) { throw ex; }

                        break;
                    }

                case CommunicationProtocol.FileOut:
                    {
                        try
                        {
                            this.SendCommandFileout(command);
                        }
                        catch (Exception ex) { throw ex; }

                        break;
                    }
            }

        }

        /// <summary>
        /// SENDING/RECEIVING BYTES
        /// </summary>
        /// <param name="data"></param>
        private void Send(byte[] data)
        {
            // Byte-array counterpart of Send(string), with the same dispatch. An unlisted protocol
            // value again writes nothing.
            switch (this.CommunicationProtocol)
            {
                case CommunicationProtocol.Serial:
                    try
                    {
                        this.SendCommandSerial(data);
                    }
                    catch { throw; }

                    break;

                case CommunicationProtocol.Ethernet:
                case CommunicationProtocol.WIFI:
                    {
                        try
                        {
                            this.SendCommandEth(data);
                        }
                        catch { throw; }

                        break;
                    }

                case CommunicationProtocol.FileOut:
                    {
                        try
                        {
                            this.SendCommandFileout(data);
                        }
                        catch { throw; }

                        break;
                    }
            }
        }

        private void SendCommandSerial(string command)
        {
            // Opens on first use. Once Connected is true the port is used as is, without checking
            // whether it is still open.
            if (!this.Connected)
                this.OpenConnection();

            lock (_serialLock)
            {
                try
                {
                    _serialComPort.Write(command);
                }
                catch
                {
                    // Any write failure becomes a DispBoardException naming the port. The original
                    // exception is not attached.
                    throw new DispBoardException("Error writing on Serial Port " + PortName);
                }
            }
        }

        private void SendCommandSerial(byte[] data)
        {
            if (!this.Connected)
                this.OpenConnection();

            lock (_serialLock)
            {
                try
                {
                    _serialComPort.Write(data, 0, data.Length);
                }
                catch
                {
                    throw new DispBoardException("Error writing on Serial Port " + PortName);
                }
            }
        }  
        
        private void SendCommandEth(string command)
        {
            if (!this.Connected)
                this.OpenConnection();

            lock (_socketLock)
            {
                try
                {
                    // With no socket, or a socket that is not Connected, the text is dropped
                    // without error.
                    if (clientSocket != null && clientSocket.Connected)
                        clientSocket.SendText(command);
                        
                }
                catch (Exception ex)
                {
                    throw new DispBoardException(
                        "Error writing on IP Port " + IPAddress + ":" + TcpPortNumber, ex);
                }
            }
        }
        private void SendCommandEth(byte[] data)
        {
            if (!this.Connected)
                this.OpenConnection();
            
            lock (_socketLock)
            {
                try
                {
                    // Same silent skip as the text overload when the socket is missing or
                    // disconnected.
                    if (clientSocket != null && clientSocket.Connected)
                        clientSocket.SendData(data, data.Length);

                }
                catch (Exception ex)
                {
                    throw new DispBoardException(
                        "Error writing on IP Port " + IPAddress + ":" + TcpPortNumber , ex);
                }
            }
            
        }  


        private void SendCommandFileout(string command)
        {
            // Text is converted with Encoding.Default, the platform's default encoding, before it
            // goes to the file.
            this.SendCommandFileout(System.Text.Encoding.Default.GetBytes(command));
        }

        private void SendCommandFileout(byte[] data)
        {
            if (!this.Connected)
                this.OpenConnection();

            lock (_fileoutLock)
            {
                try
                {
                    // Each Write appends at the stream's current position. The file was truncated
                    // when it was opened, so one connection's output starts from an empty file.
                    _streamFileout.Write(data, 0, data.Length);
                }
                catch (Exception ex)
                {
                    throw new DispBoardException("Error writing on File" + FilenameOut, ex);
                }
            }
        }

        /// <summary>
        /// Brightness related
        /// </summary>
        public void SetBrightness(int intensity)
        {
            // Intensity is sent as its decimal text to ROW_ADDRESS_ALL; the value is not
            // range-checked.
            this.SendCommand(ROW_ADDRESS_ALL, "g", intensity.ToString());
        }

        public void SetBrightnessType(BrightnessType brightnessType)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "b", ((int)brightnessType).ToString());
        }

        public void SetBrightnessRange(int min, int max)
        {
            // Two separate frames are sent: "e" with the minimum, then "f" with the maximum.
            this.SendCommand(ROW_ADDRESS_ALL, "e", min.ToString());
            this.SendCommand(ROW_ADDRESS_ALL, "f", max.ToString());
        }


        /// <summary>
        /// Ethernet related
        /// </summary>
        /// <param name="ipAddress"></param>
        public void SetEthIPAddress(string ipAddress)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "i", ipAddress);
        }

        public void SetEthTcpPort(int portNumber)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "m", portNumber.ToString());
        }

        /// <summary>
        /// WiFi related
        /// </summary>
        public void EnableWIFI(bool isEnabled)
        {
            // Convert.ToInt16 maps true to 1 and false to 0, so the data is "1" or "0".
            this.SendCommand(ROW_ADDRESS_ALL, "Z", Convert.ToInt16(isEnabled).ToString());
        }

        public void EnableWIFI(bool isEnabled, bool adHoc)
        {
            ushort val;

            // Maps the two flags to one value: disabled is 0 whatever adHoc is, enabled without ad
            // hoc is 1, and enabled with ad hoc is 2.
            if (!isEnabled)
            {
                val = 0;
            }
            else if (!adHoc)
            {
                val = 1;
            }
            else
            {
                val = 2;
            }

            this.SendCommand(ROW_ADDRESS_ALL, "Z", val.ToString());
        }

        public void SetWifiIPAddress(string ipAddress)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "W", ipAddress);
        }

        public void SetWifiTcpPort(int portNumber)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "w", portNumber.ToString());
        }

        public void SetWifiNetworkSSID(string SSIDName)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "n", SSIDName);
        }

        public void SetWifiNetworkKey(string key)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "k", key);
        }

        public void EnablePixEmulation(bool isEnabled)
        {
            this.SendCommand(ROW_ADDRESS_ALL, "U",
                                    System.Convert.ToInt16(isEnabled).ToString());
        }

        public void SetRadioChannel(int channel)
        {
            // Convert.ToInt16 throws OverflowException for a channel outside -32768 to 32767.
            this.SendCommand(ROW_ADDRESS_ALL, "z", System.Convert.ToInt16(channel).ToString());
        }

        /// <summary>
        /// Serial communication
        /// </summary>
        /// <param name="baudrate"></param>
        public void SetBaudRate(BaudRate baudrate)
        {
            // Sends the enum member's name with "br_" removed. A member named br_9600, for
            // example, would send "9600".
            this.SendCommand(ROW_ADDRESS_ALL, "G", baudrate.ToString().Replace("br_",""));
        }


        /// <summary>
        /// AutoConfig
        /// </summary>
        public void AutoConfig(int baudrate, int row, int column, AutoConfigDirection direction)
        {
            // The init frame with the baud rate is sent first, then the row, column and direction
            // frame; both go to "*".
            this.SetAutoConfigInit(baudrate);
            this.SetAutoConfigParams(row, column, direction);
        }
        public void SetAutoConfigInit(int baudrate)
        {
            string command = "a";
            this.SendCommand("*", command, baudrate.ToString());
        }
        public void SetAutoConfigParams(int row, int column, AutoConfigDirection direction)
        {
            string command = "b";
            // The row is formatted with "00" and the column with "0". Row 3, column 2 and
            // direction value 1 give "0321"; a column of 10 or more widens the field.
            this.SendCommand("*", command, row.ToString("00") + column.ToString("0") + ((int)direction).ToString());
        }

        /// <summary>
        /// IdentifyMe
        /// </summary>
        public void IdentifyMe()
        {
            this.SendCommand(ROW_ADDRESS_ALL, "l");
        }

        public void OpenConnection()
        {
            // Does nothing when Connected is already true. Connected becomes true only after the
            // transport opened; an unlisted protocol opens nothing but is still marked connected.
            if (!Connected)
            {
                try
                {
                    switch (CommunicationProtocol)
                    {
                        case CommunicationProtocol.Serial:
                            OpenSerialPort();
                            break;
                        case CommunicationProtocol.Ethernet:
                        case CommunicationProtocol.WIFI:
                            OpenIpPort();
                            break;
                        case CommunicationProtocol.FileOut:
                            OpenFileOut();
                            break;
                    }

                    Connected = true;
                }
                catch (ConnectionException ex)
                {
                    throw ex;
                }
            }
        }

        public void CloseConnection()
        {
            try
            {
                // Runs whatever Connected says, so calling it twice is harmless: each close
                // routine checks its own state.
                switch (CommunicationProtocol)
                {
                    case CommunicationProtocol.Serial:
                        CloseSerialPort();
                        break;

                    case CommunicationProtocol.Ethernet:
                    case CommunicationProtocol.WIFI:
                        CloseIpPort();
                        break;

                    case CommunicationProtocol.FileOut:
                        CloseFileOut();
                        break;
                }
                
                Connected = false;
            }
            catch (ConnectionException ex)
            {
                throw ex;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        private void OpenSerialPort()
        {
            try
            {
                // An already open port keeps its existing settings. Otherwise the port is set to
                // PortName and BaudRate with 8 data bits, no parity, one stop bit and no
                // handshake.
                if (!_serialComPort.IsOpen)
                {
                    _serialComPort.PortName = PortName;
                    _serialComPort.BaudRate = this.BaudRate;
                    _serialComPort.Parity = System.IO.Ports.Parity.None;
                    _serialComPort.DataBits = 8;
                    _serialComPort.StopBits = System.IO.Ports.StopBits.One;
                    _serialComPort.Handshake = System.IO.Ports.Handshake.None;
                    _serialComPort.Open();
                }

            }
            catch (Exception ex)
            {
                throw new ConnectionException("Problems opening Serial port " + PortName, ex);
            }
        }

        private void CloseSerialPort()
        {
            if (_serialComPort != null && _serialComPort.IsOpen)
            {
                _serialComPort.Close();
            }
        }

        private void OpenIpPort()
        {
            lock (clientSocketSyncLock)
            {
                // A second open on a live socket is refused instead of replacing it.
                if (clientSocket != null && clientSocket.Connected)
                    throw new ConnectionException("There is already an open connection. Disconnect first.");

                if (CommunicationProtocol == CommunicationProtocol.Ethernet)
                    clientSocket = new CClientSocket(EthIPAddress, EthPortNumber);

                else if (CommunicationProtocol ==  CommunicationProtocol.WIFI)
                    clientSocket = new CClientSocket(WifiIPAddress, WifiPortNumber);
                
                try
                {
                    try
                    {
                        // Waits up to 10 seconds. A false result becomes a ConnectionException,
                        // which the catch below wraps with host, port, protocol and the socket's
                        // ErrorMessage.
                        bool ret = clientSocket.Connect(TimeSpan.FromSeconds(10.0D));
                        if (!ret)
                            throw new ConnectionException("Connect() failed");
                    }
                    catch (Exception ex)
                    {
                        string errorMsg = string.Format(
                            "Problems connecting with Host {0}:{1}, protocol {2}\r\n\r\n{3}", 
                            IPAddress, 
                            TcpPortNumber, 
                            CommunicationProtocol, 
                            (clientSocket != null) ? clientSocket.ErrorMessage : "");

                        throw new ConnectionException(errorMsg, ex);
                    }
                }
                catch (Exception)
                {
                    // Whatever went wrong, the half-opened socket is disconnected and dropped
                    // before rethrowing, so a later OpenIpPort starts clean.
                    clientSocket.Disconnect();
                    clientSocket = null;
                    throw;
                }
              
            }
        }
        private void _clientSocket_OnRead(Socket soc)
        {
            string recMessage = "";
            while (!string.IsNullOrEmpty(recMessage))
            {
                recMessage = clientSocket.ReceivedText;
            }
            ReceivedText = recMessage;
        }

        private void CloseIpPort()
        {
            if (clientSocket != null)
            {
                lock (clientSocketSyncLock)
                {
                    // The null check is repeated inside the lock because another thread may have
                    // closed the socket after the first check.
                    if (clientSocket != null)
                    {
                        clientSocket.Disconnect();
                        clientSocket = null;
                    }
                }
            }
        }
        private void OpenFileOut()
        {
            // FileOut cannot open until FilenameOut is set.
            if (string.IsNullOrEmpty(this.FilenameOut))
                throw new ConnectionException("FilenameOut Property not set");

            // FileMode.Create overwrites an existing file, so each new connection starts the
            // output file from empty.
            _streamFileout = new FileStream(this.FilenameOut, FileMode.Create, FileAccess.ReadWrite);
        }

        private void CloseFileOut()
        {
            if (_streamFileout != null)
            {
                // Flushes before closing so buffered frames reach the file. The field is left
                // pointing at the closed stream.
                _streamFileout.Flush();
                _streamFileout.Close();
            }
        }
        #endregion
        #endregion

        #region ===== Graphical Commands =====
        
        /// <summary>
        /// Width and height above these values are clamped in ResetArea and DrawImage.
        /// </summary>
        private static ushort MAX_PIXEL_X = 810;
        private static ushort MAX_PIXEL_Y = 384;

        #region Properties

        /// <summary>
        /// Starting coordinate X
        /// </summary>
        public ushort StartX
        {
            get;
            set;
        }
        /// <summary>
        /// Starting coordinate Y
        /// </summary>
        public ushort StartY
        {
            get;
            set;
        }
        /// <summary>
        /// Binary operation to graphic buffer
        /// </summary>
        public GraphBinaryOperation BinaryOperation
        {
            get;
            set;
        }
        /// <summary>
        /// Font size for text
        /// </summary>
        public GraphFont Font
        {
            get;
            set;
        }
        /// <summary>
        /// Text alignment
        /// </summary>
        public Alignment Alignment
        {
            get;
            set;
        }
        /// <summary>
        /// Block update ?
        /// </summary>
        public bool DontUpdate
        {
            get;
            set;
        }

        public bool IsUnicode
        {
            get 
            {
                // Only the two Unicode fonts switch text commands to their Unicode letters and to
                // two-byte character encoding.
                return (Font == GraphFont.UNICODE_MEDIUM || Font == GraphFont.UNICODE_LARGE);
            }
        }
        #endregion

        #region Public Methods

        #region Common
        public void ShowDate(ushort startX, ushort startY, DateFormat format)
        {
            const char command = 'A';
            // The format is sent as the single character whose code is the enum value: value 2
            // gives the character with code 2, not the digit "2" that the row-addressed ShowDate
            // sends.
            string data = ((char)format).ToString();

            this.SendCommand(command, startX, startY, data);
        }

        public void ShowClock1(ushort startX, ushort startY, TimeFormat format, int delay)
        {
            const char command = 'N';
            byte[] data = new byte[5];
            data[0] = (byte)format;

            // The delay's four BitConverter bytes follow the format byte in machine byte order,
            // which is little-endian on common hardware. For example, 1000 (0x3E8) gives E8 03 00
            // 00.
            for (int i = 1; i < 5; i++)
                data[i] = BitConverter.GetBytes(delay)[i - 1];

            this.SendCommand(command, startX, startY, data);
        }

        public void ShowClock2(ushort startX, ushort startY, TimeFormat format, int delay)
        {
            const char command = 'T';
            byte[] data = new byte[5];
            data[0] = (byte)format;

            // Same five-byte payload as the graphical ShowClock1, sent with command 'T'.
            for (int i = 1; i < 5; i++)
                data[i] = BitConverter.GetBytes(delay)[i - 1];

            this.SendCommand(command, startX, startY, data);
        }

        public void WriteString(ushort startX, ushort startY, string message)
        {
            if (message.Length > 81)
                message = message.Substring(0, 81);

            // 'H' selects Unicode text and 'S' ASCII text. The same IsUnicode value decides how
            // the string is encoded.
            char command = IsUnicode ? 'H' : 'S'; 
            this.SendCommand(command, startX, startY, message, IsUnicode);
        }

        public void WriteRunningString(ushort startX, ushort startY, ushort textWidth, 
            ushort delay, byte pixelShift, string message)
        {
            if (message.Length > 255)
                message = message.Substring(0, 255);

            // delay is a ushort, so only the upper limit can fail here.
            if (delay < 0 || delay > 999)
                throw new DispBoardException("Delay must be >0 and <1000");

            bool isUnicode = this.IsUnicode;

            char command = isUnicode ? 'h' : 'O';
            // ASCII: char startAddr[x(2)][y(2)] + char command + char colorByte +
            // char font + char align + char upd + char[] message
            // UNICODE ADD: char unicode + U_ETX     
            int datalength;
            // Five header bytes are followed by the text and, for Unicode, two terminator bytes.
            // "ABC" needs 5 + 6 + 2 = 13 bytes as Unicode and 5 + 3 = 8 as ASCII. The copy loop
            // below relies on String2ByteArray giving exactly that many bytes.
            if (isUnicode)
                datalength = 5 + message.Length * 2 + 2;
            else
                datalength = 5 + message.Length;

            byte[] data = new byte[datalength];
            // textWidth and delay are each written as two BitConverter bytes in machine order, low
            // byte first on little-endian hardware.
            data[0] = BitConverter.GetBytes(textWidth)[0];
            data[1] = BitConverter.GetBytes(textWidth)[1];
            data[2] = BitConverter.GetBytes(delay)[0];
            data[3] = BitConverter.GetBytes(delay)[1];
            data[4] = pixelShift;
            int i = 5;
            foreach (byte val in Helper.String2ByteArray(message, isUnicode))
            {
                data[i] = val;
                ++i;
            }
            if (isUnicode)
            {
                // The Unicode terminator is built into the payload here, because the byte-array
                // SendCommand adds nothing after the data.
                data[i++] = Helper.U_ETX[0];
                data[i] = Helper.U_ETX[1];
            }
            this.SendCommand(command, startX, startY, data);
        }

        public void WriteRunningString(ushort startX, ushort startY, ushort textWidth, ushort delay, string message)
        {
            // Shifts one pixel per step when the caller gives no shift.
            this.WriteRunningString(startX, startY, textWidth, delay, (byte)1, message);
        }

        public void SetMicroTabEmulationFont(TabFont font)
        {
            const char command = 'F';
            byte[] data = new byte[1];
            data[0] = (byte)font;

            // Sends the font as one raw byte at the current StartX and StartY.
            this.SendCommand(command, data);
            
        }

        public void SetEmulationTextFont(GraphFont font)
        {
            const char command = 'F';
            GraphFont oldFont = this.Font;
            // Font is changed only so GetStartBuffer writes the new font into the header of the
            // 'F' frame, sent at (0, 0) with no payload. The previous font is then restored.
            this.Font = font;
            
            this.SendCommand(command, 0, 0, string.Empty);

            Font = oldFont;
        }

        public void SetDigitalOutputs(BitArray IOControls, BitArray volts)
        {
            const char command = 'i';

            // Each BitArray is turned into a string by Helper.BitArray2String and parsed as base
            // 2. Casting to byte keeps only the low 8 bits: "00000101" gives 5, and 256 would give
            // 0.
            int I_O = Convert.ToInt32(Helper.BitArray2String(IOControls), 2);
            int VOLT = Convert.ToInt32(Helper.BitArray2String(volts), 2);

            byte[] data = new byte[2];
            data[0] = (byte)I_O;
            data[1] = (byte)VOLT;

            SendCommand(command, data);
        }

        public void ResetArea(ushort startX, ushort startY, ushort width, ushort height)
        {
            // The clamping changes only the width and height written into the payload. startX and
            // startY are passed on unchecked.
            if (width > MAX_PIXEL_X)
                width = MAX_PIXEL_X;
            if (height > MAX_PIXEL_Y)
                height = MAX_PIXEL_Y;

            const char command = 'Q';
            byte[] data = new byte[4];

            // Width then height, each as two BitConverter bytes in machine order.
            data[0] = BitConverter.GetBytes(width)[0];
            data[1] = BitConverter.GetBytes(width)[1];
            data[2] = BitConverter.GetBytes(height)[0];
            data[3] = BitConverter.GetBytes(height)[1];

            this.SendCommand(command, startX, startY, data);
        }

        public void ResetArea(ushort width, ushort height)
        {
            this.ResetArea(this.StartX, this.StartY, width, height);
        }

        public void DrawArea(ushort startX, ushort startY, ushort width, ushort height)
        {
            // Drawing reuses the reset-area 'Q' command with BinaryOperation switched to NOT for
            // that one frame, then puts back the caller's operation.
            GraphBinaryOperation oldOperation = this.BinaryOperation;
            this.BinaryOperation = GraphBinaryOperation.NOT;
            this.ResetArea(startX, startY, width, height);
            this.BinaryOperation = oldOperation;
        }
        public void DrawPixel(ushort xPos, ushort yPos)
        {
            // A pixel is a 1×1 area drawn with DrawArea.
            this.DrawArea(xPos, yPos, 1, 1);
        }

        /// <summary>
        /// Unable/Enable pointed object
        /// </summary>
        public void DisableActiveObject(ushort startX, ushort startY)
        {
            const char command = 't';
            // The 't' command is sent at the given position with an empty payload.
            this.SendCommand(command, startX, startY, string.Empty);
        }

        /// <summary>
        /// Draw an image on display
        /// </summary>
        /// <param name="bmpPath"></param>
        public void DrawImage(string bmpPath)
        {
            this.DrawImage(0, 0, bmpPath);
        }

        public void DrawImage(ushort startX, ushort startY, string bmpPath)
        {
            if (!File.Exists(bmpPath))
                throw new FileNotFoundException("File Bitmap not found...");

            // The image is loaded only to read its size. Dimensions above 65535 wrap when cast to
            // ushort.
            System.Drawing.Image image = System.Drawing.Image.FromFile(bmpPath);

            this.DrawImage(startX, startY, (ushort)image.Width, (ushort)image.Height, bmpPath);
        }

        /// <summary>
        /// Draw an image on display
        /// </summary>
        /// <param name="bmpPath"></param>
        public void DrawImage(ushort startX, ushort startY, ushort width, ushort height, string bmpPath)
        {
            // Clamping affects only the width and height in the header; the pixel data below
            // always covers the whole bitmap.
            if (width > MAX_PIXEL_X)
                width = MAX_PIXEL_X;
            if (height > MAX_PIXEL_Y)
                height = MAX_PIXEL_Y;

            if (!File.Exists(bmpPath))
                throw new FileNotFoundException("File Bitmap not found...");

            Bitmap bitmap = new Bitmap(bmpPath);

            // Only 1-bit indexed bitmaps are accepted; anything else throws before any byte is
            // sent.
            if (bitmap.PixelFormat != System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
                throw new DispBoardException("Bitmap format must be Monocromatic");

            // Width divided by 8 (bits composing a byte)
            int imageWidth = bitmap.Width * Convert.ToInt32(Math.Ceiling((decimal)bitmap.Height / 8));

            byte[] data = new byte[imageWidth + 4];

            data[0] = BitConverter.GetBytes(width)[0];
            data[1] = BitConverter.GetBytes(width)[1];
            data[2] = BitConverter.GetBytes(height)[0];
            data[3] = BitConverter.GetBytes(height)[1];

            int counter = 1;
            int j = 4;
            string imageString = "";
            // Pixels are packed column by column, top to bottom. A pure black pixel, with R, G and
            // B all 0, gives "1" and any other color gives "0". A 10×12 image needs ceil(12 / 8) =
            // 2 bytes per column, so 20 data bytes plus the 4-byte header.
            for (int col = 0; col < bitmap.Width; col++)
            {
                // counter restarts for each column, so no byte ever holds bits from two columns.
                counter = 1;
                for (int row = 0; row < bitmap.Height; row++)
                {
                    Color color = bitmap.GetPixel(col, row);
                    imageString += (color.R == 0 && color.G == 0 && color.B == 0) ? "1" : "0";

                    // Once imageString = 8, write byte and empty imageString
                    // Needed a reversed string in input
                    if (counter % 8 == 0)
                    {
                        data[j] = Convert.ToByte(Helper.ReverseString(imageString), 2);
                        j++;
                        imageString = "";
                    }
                    ++counter;
                }
                // If imageString is not 8 chars long, adding 0s and write byte
                if (!string.IsNullOrEmpty(imageString))
                {
                    // With a height of 12, the last 4 bits of a column, for example "1010", become
                    // "10100000" before reversal and conversion.
                    imageString = imageString + new String('0', (8 - imageString.Length));
                    data[j] = Convert.ToByte(Helper.ReverseString(imageString), 2);
                    j++;
                    imageString = "";
                }
            }
            // The data has no terminator; the byte-array SendCommand adds ETX and the checksum
            // covering header and pixels.
            this.SendCommand('I', startX, startY, data);
        }
        #endregion

        #endregion

        #endregion
    }
}
