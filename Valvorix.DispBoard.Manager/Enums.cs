using System;

namespace Valvorix.DispBoard.Manager
{
    /// <summary>
    /// Link used to reach the display board
    /// </summary>
    public enum CommunicationProtocol
    {
        Serial,
        Ethernet,
        WIFI,
        FileOut,
        /// <summary>
        /// Boards with the ENC28J60 Ethernet controller: same TCP link as Ethernet
        /// </summary>
        ENC28j60 = Ethernet
    }

    public enum Technology
    {
        PIX,
        Valvorix,
        Fibers
    }

    /// <summary>
    /// Board models. Several names denote the same kind of board:
    /// text (tab) boards and graphic boards.
    /// </summary>
    public enum Model
    {
        SM,
        TAB,
        PG1,
        Microtab = TAB,
        UiM2T = TAB,
        WS1355 = TAB,
        MicrotempRacetimer = PG1,
        UiM6TN = PG1,
        WS1390 = PG1
    }

    /// <summary>
    /// Clock display format, sent as its number
    /// </summary>
    public enum TimeFormat
    {
        Disable = 0,
        TimeOnly = 1,
        H_MM_SS = 2
    }

    /// <summary>
    /// Date display format, sent as its number
    /// </summary>
    public enum DateFormat
    {
        Disable = 0
    }

    /// <summary>
    /// Operation between the drawn object and the graphic buffer (0 = plain write)
    /// </summary>
    public enum GraphBinaryOperation : byte
    {
        NOT = 1
    }

    /// <summary>
    /// Graphic text fonts, sent as the font byte
    /// </summary>
    public enum GraphFont : byte
    {
        DisplayTextFont_Font2 = 2,
        kTextFont3 = 3,
        DisplayTextFont_Font4 = 4,
        UNICODE_MEDIUM = 0x10,
        UNICODE_LARGE = 0x11
    }

    /// <summary>
    /// Serial baud rates; the number after "br_" is sent to the board
    /// </summary>
    public enum BaudRate
    {
        br_1200,
        br_2400,
        br_4800,
        br_9600,
        br_19200,
        br_38400,
        br_57600,
        br_115200
    }

    /// <summary>
    /// Day of week as the board counts it (Monday = 1)
    /// </summary>
    public enum Days
    {
        Monday = 1,
        Tuesday,
        Wednesday,
        Thursday,
        Friday,
        Saturday,
        Sunday
    }

    /// <summary>
    /// Font of the MicroTab emulation, sent as a byte
    /// </summary>
    public enum TabFont : byte
    {
    }

    /// <summary>
    /// Graphic text alignment, sent as a byte (0 = left)
    /// </summary>
    public enum Alignment : byte
    {
    }

    /// <summary>
    /// Brightness control (0 = automatic)
    /// </summary>
    public enum BrightnessType
    {
        ManuallyBrightness = 1
    }

    /// <summary>
    /// Direction in which auto-configured boards are numbered
    /// </summary>
    public enum AutoConfigDirection
    {
    }
}
