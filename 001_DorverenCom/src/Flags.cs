using System;

namespace Dorveren.Com {
    /// <summary>
    /// 比較するフォーマット
    /// </summary>
    [Flags]
    public enum Formats {
        None = 0,
        /// <summary>
        /// Number to Protection share their bits with FormatFlag in Dorveren (bit 1 there is
        /// Enabled), so a FormatFlag value without Enabled casts straight to Formats. Style has no
        /// FormatFlag member and takes the next free bit.
        /// </summary>
        Number = 2,
        Alignment = 4,
        Font = 8,
        Borders = 16,
        Interior = 32,
        Protection = 64,
        Style = 128
    }

    /// <summary>
    /// スタイルの比較結果
    /// </summary>
    [Flags]
    public enum StyleFlag {
        None = 0,
        Name = 1
    }

    /// <summary>
    /// 表示形式の比較結果
    /// </summary>
    [Flags]
    public enum NumberFlag {
        None = 0,
        NumberFormat = 1
    }

    /// <summary>
    /// 配置の比較結果
    /// </summary>
    [Flags]
    public enum AlignmentFlag {
        None = 0,
        Horizontal = 1,
        Vertical = 2,
        WrapText = 4,
        MergeCells = 8,
        ShrinkToFit = 16,
        AddIndent = 32,
        IndentLevel = 64,
        Orientation = 128,
        ReadingOrder = 256
    }

    /// <summary>
    /// 色の比較結果 (ColorType.CompareTo)
    /// </summary>
    [Flags]
    public enum ColorFlag {
        None = 0,
        /// <summary>
        /// These bits are cast into FontFlag and InteriorFlag, so they stay above every other bit
        /// of both enums. FontFlag.ColorIndex..ColorValue equal them; the InteriorFlag Background
        /// and Foreground members add them to their own group bit.
        /// </summary>
        Index = 0x10000,
        Shade = 0x20000,
        Theme = 0x40000,
        Value = 0x80000
    }

    /// <summary>
    /// フォントの比較結果
    /// </summary>
    [Flags]
    public enum FontFlag {
        None = 0,
        Bold = 1,
        Italic = 2,
        Strikethrough = 4,
        Subscript = 8,
        Superscript = 16,
        Underline = 32,
        ThemeFont = 64,
        Name = 128,
        Size = 256,
        Color = 512,
        ColorIndex = (int)ColorFlag.Index,
        ColorShade = (int)ColorFlag.Shade,
        ColorTheme = (int)ColorFlag.Theme,
        ColorValue = (int)ColorFlag.Value
    }

    /// <summary>
    /// 塗りつぶしの比較結果
    /// </summary>
    [Flags]
    public enum InteriorFlag {
        None = 0,
        Pattern = 1,
        /// <summary>
        /// CompareTo in InteriorType reports one colour at a time, and the ColorFlag bits it adds are
        /// the same for both colours. Each colour member is therefore its group bit plus the ColorFlag
        /// bit, e.g. BackgroundIndex = Background Or Index.
        /// </summary>
        Background = 2,
        Foreground = 4,
        BackgroundColor = Background | (int)ColorFlag.Value,
        BackgroundIndex = Background | (int)ColorFlag.Index,
        BackgroundShade = Background | (int)ColorFlag.Shade,
        BackgroundTheme = Background | (int)ColorFlag.Theme,
        ForegroundColor = Foreground | (int)ColorFlag.Value,
        ForegroundIndex = Foreground | (int)ColorFlag.Index,
        ForegroundShade = Foreground | (int)ColorFlag.Shade,
        ForegroundTheme = Foreground | (int)ColorFlag.Theme
    }

    /// <summary>
    /// 罫線 (4辺) の比較結果
    /// </summary>
    [Flags]
    public enum BordersFlag {
        None = 0,
        LeftBorder = 1,
        RightBorder = 2,
        TopBorder = 4,
        BottomBorder = 8,
        AllBorders = LeftBorder | RightBorder | TopBorder | BottomBorder
    }

    /// <summary>
    /// 罫線 (1辺) の比較結果
    /// </summary>
    [Flags]
    public enum BorderFlag {
        None = 0,
        LineStyle = 1,
        Weight = 2,
        Color = 4
    }

    /// <summary>
    /// 保護の比較結果
    /// </summary>
    [Flags]
    public enum ProtectionFlag {
        None = 0,
        Locked = 1,
        Hidden = 2
    }
}
