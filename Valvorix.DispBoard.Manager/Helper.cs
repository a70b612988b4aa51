using System;
using System.Collections;
using System.Text;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// Frame building for the display board protocol:
    /// ESC, row address, command, data, ETX, checksum (sum of the bytes ESC..ETX) &amp; 0x7F.
    /// Graphic frames start with ESC, X(2), Y(2) little endian, command, operation, font, align, update.
    /// </summary>
    public static class Helper
    {
        public const byte ESC = 0x1B;
        public const byte ETX = 0x03;

        /// <summary>
        /// End of a Unicode text (ETX as UTF-16 little endian)
        /// </summary>
        public static readonly byte[] U_ETX = new byte[] { ETX, 0x00 };

        // Single byte per character, as the board's character set
        internal static readonly Encoding TextEncoding = Encoding.GetEncoding(28591);

        public static string PadLeft(int value, int length)
        {
            return value.ToString().PadLeft(length, '0');
        }

        public static string ComposeCommand(params string[] parts)
        {
            return string.Concat(parts);
        }

        public static Days DayOfWeek2Days(DayOfWeek dayOfWeek)
        {
            return dayOfWeek == DayOfWeek.Sunday ? Days.Sunday : (Days)(int)dayOfWeek;
        }

        /// <summary>
        /// ESC, row address, command, column(2)
        /// </summary>
        public static byte[] GetStartBuffer(char command, string rowAddress, int column)
        {
            char[] startColumn = PadLeft(column, 2).ToCharArray();
            return new byte[] { ESC, (byte)rowAddress[0], (byte)command, (byte)startColumn[0], (byte)startColumn[1] };
        }

        /// <summary>
        /// ESC, X(2), Y(2), command, binary operation, font, alignment, update flag
        /// </summary>
        public static byte[] GetStartBuffer(char command, ushort startX, ushort startY,
                                            GraphBinaryOperation operation, GraphFont font,
                                            Alignment alignment, bool dontUpdate)
        {
            byte[] x = BitConverter.GetBytes(startX);
            byte[] y = BitConverter.GetBytes(startY);
            return new byte[] { ESC, x[0], x[1], y[0], y[1], (byte)command,
                                (byte)operation, (byte)font, (byte)alignment, (byte)(dontUpdate ? 1 : 0) };
        }

        public static byte[] String2ByteArray(string text)
        {
            return String2ByteArray(text, false);
        }

        public static byte[] String2ByteArray(string text, bool isUnicode)
        {
            return isUnicode ? Encoding.Unicode.GetBytes(text) : TextEncoding.GetBytes(text);
        }

        public static int CheckSum(byte[] data)
        {
            int sum = 0;
            if (data != null)
                foreach (byte b in data)
                    sum += b;
            return sum;
        }

        /// <summary>
        /// Bytes from index start to index end, both included
        /// </summary>
        public static byte[] ExtractBytes(byte[] buffer, int start, int end)
        {
            byte[] result = new byte[Math.Max(0, end - start + 1)];
            Array.Copy(buffer, start, result, 0, result.Length);
            return result;
        }

        /// <summary>
        /// Whole frame: ESC, row address, command, data, ETX, checksum
        /// </summary>
        public static byte[] PrepareCommand(string rowAddress, string command, string data)
        {
            byte[] body = String2ByteArray(rowAddress.Substring(0, 1) + command + data);
            byte[] frame = new byte[body.Length + 3];
            frame[0] = ESC;
            body.CopyTo(frame, 1);
            frame[frame.Length - 2] = ETX;
            frame[frame.Length - 1] = (byte)(CheckSum(frame) & 0x7F);
            return frame;
        }

        /// <summary>
        /// Bits as a binary number string, highest index first
        /// </summary>
        public static string BitArray2String(BitArray bits)
        {
            StringBuilder sb = new StringBuilder(bits.Length);
            for (int i = bits.Length - 1; i >= 0; i--)
                sb.Append(bits[i] ? '1' : '0');
            return sb.ToString();
        }

        public static string ReverseString(string text)
        {
            char[] chars = text.ToCharArray();
            Array.Reverse(chars);
            return new string(chars);
        }
    }
}
