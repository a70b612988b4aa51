// Console start of the display-board stand-in: DisplayBoardStandIn.exe [port], default 21967, on 127.0.0.1.
using System;
using System.Threading;

namespace DisplayBoardStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 21967;
            using (DisplayBoard board = new DisplayBoard(port))
            {
                Console.WriteLine("Display board stand-in listening on 127.0.0.1:{0}", board.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
