using System;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// Wrong command or failure while talking to a display board
    /// </summary>
    public class DispBoardException : Exception
    {
        public DispBoardException(string message) : base(message) { }
        public DispBoardException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>
    /// Opening the link to a display board failed
    /// </summary>
    public class ConnectionException : Exception
    {
        public ConnectionException(string message) : base(message) { }
        public ConnectionException(string message, Exception innerException) : base(message, innerException) { }
    }
}
