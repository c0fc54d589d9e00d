/*
 * Enumerations for the terminal's settings: newline, cursor keys, function keys, Home/End,
 * Backspace, default colour, cursor style and capture file format. Several enumerations give one
 * value two names, so those two names share one list position.
 */
namespace ComponentPro.Net.Terminal
{
    // The Settings pages index these by position: each value is its item's place in the page's list.

    public enum TerminalNewLineType
    {
        Carriage = 0,
        CarriageReturnAndLineFeed = 1,
        /// <summary>
        /// An alias with the same value 1, so it adds no list position; turning the value 1 back
        /// into a name may give either name.
        /// </summary>
        Crlf = CarriageReturnAndLineFeed
    }

    public enum TerminalCursorKeys
    {
        Normal = 0,
        Application = 1,
        All = Normal
    }

    /// <summary>
    /// What the function keys send.
    /// </summary>
    public enum TerminalKeysMode
    {
        Normal = 0,
        EscNumber,
        Linux,
        XtermR6,
        Vt400,
        Vt100Plus,
        Sco,
        Vt52
    }

    public enum TerminalHomeAndEndKeys
    {
        Standard = 0,
        Rxvt = 1,
        Normal = Standard
    }

    public enum TerminalBackspaceKey
    {
        ControlH = 0,
        Delete = 1,
        Backspace = ControlH
    }

    public enum TerminalDefaultColor
    {
        Black,
        Red,
        Green,
        Yellow,
        Blue,
        Magenta,
        Cyan,
        White,
        Default
    }

    public enum TerminalCursorStyles
    {
        Normal = 0,
        Underline = 1
    }

    public enum TerminalCaptureFileFormat
    {
        Unknown,
        BMP,
        GIF,
        HTML,
        JPEG,
        PNG,
        TIFF,
        ANSI
    }
}
