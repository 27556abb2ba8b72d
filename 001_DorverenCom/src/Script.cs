/*
 * Holds value-type snapshots of a cell's formatting and reports where two snapshots differ, as
 * flag values. FormatType groups the sections: style, number format, alignment, font, borders,
 * interior and protection. A Formats bitmask picks which sections ToText prints and which sections
 * CompareTo compares. FormatType.CompareTo asks each selected section's own CompareTo for its
 * difference bits and gathers them into a FlagType. That FlagType records the same mask, so its
 * ToString later prints only the sections that were compared. FormatType and FlagType each keep
 * one static StringBuilder, shared by all values of that type and cleared at the start of every
 * call.
 */
using System;
using System.Runtime.InteropServices;

namespace Dorveren.Com {
    /// <summary>
    /// Format Type Represents
    /// </summary>
    [Guid("3b80a3d0-4576-11e2-a2b2-c485081a6f2a")]
    public struct FormatType {
        /// <summary>
        /// Style
        /// </summary>
        public StyleType Style;
        /// <summary>
        /// Number
        /// </summary>
        public NumberType Number;
        /// <summary>
        /// Alignment
        /// </summary>
        public AlignmentType Alignment;
        /// <summary>
        /// Font
        /// </summary>
        public FontType Font;
        /// <summary>
        /// Bordr
        /// </summary>
        public BordersType Borders;
        /// <summary>
        /// Interior
        /// </summary>
        public InteriorType Interior;
        /// <summary>
        /// Protection
        /// </summary>
        public ProtectionType Protection;
        /// <summary>
        /// Flag
        /// </summary>
        public FlagType Flag;

        /// <summary>
        /// Style Key
        /// </summary>
        public string Key {
            // Builds the key as the BuiltIn flag written as 1 or 0, a colon, then the local style
            // name in lowercase; for example BuiltIn true with NameLocal "Normal" gives
            // "1:normal", and "Normal" and "NORMAL" give the same key.
            get {
                // A null, empty or whitespace-only name gives just the flag and colon, such as
                // "0:", and this check also keeps ToLowerInvariant from being called on null.
                if(string.IsNullOrWhiteSpace(Style.NameLocal))
                {
                    return $"{(Style.BuiltIn ? 1 : 0)}:";
                }
                else
                {
                    return $"{(Style.BuiltIn ? 1 : 0)}:{Style.NameLocal.ToLowerInvariant()}";
                }
            }
        }
        /// <summary>
        /// One buffer shared by every FormatType value; it is created on the first ToText call and
        /// reused after that.
        /// </summary>
        private static System.Text.StringBuilder sb;
        /// <summary>
        /// Text配列の生成
        /// </summary>
        /// <param name="g"></param>
        /// <returns></returns>
        public string ToText(Formats g) {
            // Creates the buffer on first use; later calls clear it so text from the previous call
            // is not carried over.
            if(sb == null) {
                sb = new System.Text.StringBuilder();
            } else {
                sb.Clear();
            }

            // Each section is printed only when its bit is set in g, always in the order Style,
            // Number, Alignment, Font, Borders, Interior, Protection, one "Name:value" line per
            // section; the Flag field is never printed.
            if(g.HasFlag(Formats.Style)) {
                sb.AppendLine("Style:" + Style.ToString());
            }

            if(g.HasFlag(Formats.Number)) {
                sb.AppendLine("Number:" + Number.ToString());
            }
            if(g.HasFlag(Formats.Alignment)) {
                sb.AppendLine("Alignment:" + Alignment.ToString());
            }
            if(g.HasFlag(Formats.Font)) {
                sb.AppendLine("Font:" + Font.ToString());
            }
            if(g.HasFlag(Formats.Borders)) {
                sb.AppendLine("Borders:" + Borders.ToString());
            }
            if(g.HasFlag(Formats.Interior)) {
                sb.AppendLine("Interior:" + Interior.ToString());
            }
            if(g.HasFlag(Formats.Protection)) {
                sb.AppendLine("Protection:" + Protection.ToString());
            }
            // AppendLine leaves a newline after the last section, so CR and LF characters are
            // trimmed from both ends; a mask with no section bits gives an empty string.
            return sb.ToString().Trim("\r\n".ToCharArray());
        }

        /// <summary>
        /// 比較の実施
        /// </summary>
        /// <param name="t"></param>
        /// <param name="g"></param>
        /// <returns></returns>
        public FlagType CompareTo(FormatType t, Formats g) {
            // Storing g lets FlagType.ToString print only the sections compared here; a section
            // left out of g keeps its zero default flag value.
            FlagType rtn = new FlagType();
            rtn.Format = g;

            if(g.HasFlag(Formats.Style)) {
                // Style.CompareTo calls Equals on this value's NameLocal, so NameLocal must be
                // non-null on this side; a null on the other side counts as a difference.
                rtn.Style = Style.CompareTo(t.Style);
            }

            if(g.HasFlag(Formats.Number)) {
                rtn.Number = Number.CompareTo(t.Number);
            }
            if(g.HasFlag(Formats.Alignment)) {
                rtn.Alignment = Alignment.CompareTo(t.Alignment);
            }
            if(g.HasFlag(Formats.Font)) {
                rtn.Font = Font.CompareTo(t.Font);
            }
            if(g.HasFlag(Formats.Borders)) {
                rtn.Borders = Borders.CompareTo(t.Borders);
            }
            if(g.HasFlag(Formats.Interior)) {
                rtn.Interior = Interior.CompareTo(t.Interior);
            }
            if(g.HasFlag(Formats.Protection)) {
                rtn.Protection = Protection.CompareTo(t.Protection);
            }
            return rtn;
        }
    }

    /// <summary>
    /// Style Type情報
    /// </summary>
    [Guid("3b80a3d1-4576-11e2-a2b2-c485081a6f2a")]
    public struct StyleType {
        /// <summary>
        /// TRUEは標準スタイルとなります。Falseはユーザー定義スタイルとなります。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean BuiltIn;

        /// <summary>
        /// ローカライズされたスタイル名
        /// </summary>
        [MarshalAs(UnmanagedType.BStr)]
        public string NameLocal;

        /// <summary>
        /// スタイル名
        /// </summary>
        [MarshalAs(UnmanagedType.BStr)]
        public string Name;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // Only BuiltIn, as 1 or 0, and NameLocal are printed; Name is not.
            return $"BuiltIn:{(BuiltIn ? 1 : 0)} Style:{NameLocal}";
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public StyleFlag CompareTo(StyleType t) {
            // Only NameLocal is compared, ordinally and ignoring case, so "Normal" against
            // "normal" gives None; a change in BuiltIn or Name alone is not reported.
            StyleFlag rtn = StyleFlag.None;
            if(!NameLocal.Equals(t.NameLocal, System.StringComparison.OrdinalIgnoreCase)) {
                rtn |= StyleFlag.Name;
            }
            return rtn;
        }
    }

    /// <summary>
    /// 比較結果を格納
    /// </summary>
    [Guid("3b80a3d2-4576-11e2-a2b2-c485081a6f2a")]
    public struct FlagType {
        /// <summary>
        /// 比較するフォーマット
        /// </summary>
        public Formats Format;
        /// <summary>
        /// スタイル
        /// </summary>
        public StyleFlag Style;
        /// <summary>
        /// 表示形式
        /// </summary>
        public NumberFlag Number;
        /// <summary>
        /// 配置
        /// </summary>
        public AlignmentFlag Alignment;
        /// <summary>
        /// フォント
        /// </summary>
        public FontFlag Font;
        /// <summary>
        /// 罫線
        /// </summary>
        public BordersFlag Borders;
        /// <summary>
        /// 塗りつぶし
        /// </summary>
        public InteriorFlag Interior;

        /// <summary>
        /// 保護
        /// </summary>
        public ProtectionFlag Protection;

        /// <summary>
        /// This buffer belongs to FlagType and is separate from the one in FormatType; it is shared
        /// by all FlagType values and cleared at the start of each ToString.
        /// </summary>
        private static System.Text.StringBuilder sb;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            if(sb == null) {
                sb = new System.Text.StringBuilder();
            } else {
                sb.Clear();
            }

            // For each section recorded in Format, that section's flag value is turned into text
            // by ResourceEnumConverterBase.ConvertToString and put on its own line, in the same
            // section order as FormatType.ToText.
            if(this.Format.HasFlag(Formats.Style)) {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Style, true));
            }
            
            if (this.Format.HasFlag(Formats.Number))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Number, true));
            }

            if (this.Format.HasFlag(Formats.Alignment))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Alignment, true));
            }

            if (this.Format.HasFlag(Formats.Font))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Font, true));
            }

            if (this.Format.HasFlag(Formats.Borders))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Borders, true));
            }

            if (this.Format.HasFlag(Formats.Interior))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Interior, true));
            }

            if (this.Format.HasFlag(Formats.Protection))
            {
                sb.AppendLine(Com.Converters.ResourceEnumConverterBase.ConvertToString(this.Protection, true));
            }

            // Removes the newline left by the last AppendLine; a Format with no section bits gives
            // an empty string.
            return sb.ToString().Trim("\r\n".ToCharArray());
        }
    }

    /// <summary>
    /// Number Type情報
    /// </summary>
    [Guid("3b80a3d3-4576-11e2-a2b2-c485081a6f2a")]
    public struct NumberType {

        /// <summary>
        /// 表示形式　ないかった場合は、Empty
        /// </summary>
        [MarshalAs(UnmanagedType.BStr)]
        public string NumberFormat;
        /// <summary>
        /// Gives the format string as it is; interpolation turns a null NumberFormat into an empty
        /// string.
        /// </summary>
        public override string ToString() {
            return $"{NumberFormat}";
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public NumberFlag CompareTo(NumberType t) {
            // new NumberFlag() is the zero value, so the result has no bits set unless the format
            // differs.
            NumberFlag rtn = new NumberFlag();
            // Compared ordinally and ignoring case; this side's NumberFormat must be non-null
            // because Equals is called on it.
            if(!NumberFormat.Equals(t.NumberFormat,StringComparison.OrdinalIgnoreCase)) {
                rtn |= NumberFlag.NumberFormat;
            }
            return rtn;
        }
    }

    /// <summary>
    /// AlignmentType情報
    /// </summary>
    [Guid("3b80a3d4-4576-11e2-a2b2-c485081a6f2a")]
    public struct AlignmentType {
        //XlHAlign
        /// <summary>
        /// セルの水平方向の配置を示す Variant 値を取得または設定します。
        /// </summary>
        public int Horizontal;  //XlHAlign  

        /// <summary>
        /// セルの垂直方向の配置を示す Variant 値を取得または設定します。
        /// </summary>
        public int Vertical;    //XlVAlign  

        /// <summary>
        /// true に設定されているときは、セルのテキストは折り返され、セルの縦方向に長さ制限なしで表示されます。
        /// false に設定されているときは、長いテキスト行はセルからはみ出して表示されます。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean WrapText;

        /// <summary>
        /// true に設定されているときは、複数のセルが 1 つのセルに結合されます。
        /// 既に結合されているセルを結合しなおすと、セルが分割されます。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean MergeCells;

        /// <summary>
        /// true に設定されているときは、セルで利用可能な水平方向の範囲内に収まるように、表示される文字のサイズが自動的に縮小されます。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean ShrinkToFit;

        /// <summary>
        /// テキストに先頭の空白を挿入するかどうかを示す Variant 値を取得または設定します。
        /// HorizontalAlignment 値が xlGeneral または xlLeft に設定されているとき、セルの内容は左寄せで、値が AddIndent プロパティの値 (true または false) に関係なく、1 つの空白が挿入されます。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean AddIndent;  //VARIANT

        /// <summary>
        /// セル内のテキストの空白のサイズを示す 0 から 15 までの値を取得または設定します。
        /// 空白のサイズは、現在のセル内の文字の高さに対して相対的に計算されます。
        /// </summary>
        public int IndentLevel;

        /// <summary>
        /// セル内のテキストの方向を示す整数値を取得または設定します。
        /// </summary>
        public int Orientation;

        /// <summary>
        /// セル内のテキストの方向を示す値を取得または設定します。
        /// </summary>
        public int ReadingOrder;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // Prints only the horizontal, vertical, wrap and merge settings, with the two booleans
            // written as True or False; the other fields are compared but not printed.
            return string.Format("Horz:{0} Vert:{1} Wrap:{2} Merge:{3}", Horizontal,Vertical, WrapText, MergeCells) ;
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public AlignmentFlag CompareTo(AlignmentType t) {
            // Each field that differs sets its own bit, and all differences are gathered instead
            // of stopping at the first one.
            AlignmentFlag rtn = new AlignmentFlag();
            if(Horizontal != t.Horizontal) {
                rtn |= AlignmentFlag.Horizontal;
            }
            if(Vertical != t.Vertical) {
                rtn |= AlignmentFlag.Vertical;
            }
            if(WrapText != t.WrapText) {
                rtn |= AlignmentFlag.WrapText;
            }
            if(MergeCells != t.MergeCells) {
                rtn |= AlignmentFlag.MergeCells;
            }
            if(ShrinkToFit != t.ShrinkToFit) {
                rtn |= AlignmentFlag.ShrinkToFit;
            }
            if(AddIndent != t.AddIndent) {
                rtn |= AlignmentFlag.AddIndent;
            }
            // IndentLevel is compared only when this side's AddIndent is true; for example, this
            // side false and the other side true with levels 0 and 3 sets AddIndent but not
            // IndentLevel.
            if(AddIndent && IndentLevel != t.IndentLevel) {
                rtn |= AlignmentFlag.IndentLevel;
            }
            if(Orientation != t.Orientation) {
                rtn |= AlignmentFlag.Orientation;
            }
            if(ReadingOrder != t.ReadingOrder) {
                rtn |= AlignmentFlag.ReadingOrder;
            }
            return rtn;
        }
    }

    /// <summary>
    /// Font settings of a cell; Equals gives a yes-or-no answer that stops at the first difference,
    /// while CompareTo reports every difference as FontFlag bits.
    /// </summary>
    [Guid("3b80a3d5-4576-11e2-a2b2-c485081a6f2a")]
    public struct FontType {
        /// <summary>
        /// 太字
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Bold;

        /// <summary>
        /// 斜体
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Italic;

        /// <summary>
        /// 取り消し線
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Strikethrough;


        /// <summary>
        /// 下付き文字オプションが設定されている場合は true。下付き文字オプションがない場合は false です。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Subscript;

        /// <summary>
        /// 上付き文字オプションが設定されている場合は true。上付き文字オプションがない場合は false です。
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Superscript;

        /// <summary>
        /// フォントの下線の種類の Variant を取得または設定します。
        /// </summary>
        public int Underline;   //Variant

        /// <summary>
        /// 選択したフォントに適用されているテーマ フォントの種類。
        /// </summary>
        public int ThemeFont;

        /// <summary>
        /// フォント名
        /// </summary>
        [MarshalAs(UnmanagedType.BStr)]
        public string Name;

        /// <summary>
        /// フォント サイズ
        /// </summary>
        public double Size;

        /// <summary>
        /// 色設定
        /// </summary>
        public ColorType Color;

        /// <summary>
        /// ログ用
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // Prints only the theme font, name and size, for logging.
            return $"Theme:{ThemeFont} Name:{Name} Size:{Size}";
        }
        /// <summary>
        /// 同じかどうか
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public Boolean Equals(FontType t) {
            // Checks run in a fixed order and return false at the first difference; the colour is
            // compared before the name and size.
            if(Bold != t.Bold) {
                return false;
            } else if(Italic != t.Italic) {
                return false;
            } else if(Strikethrough != t.Strikethrough) {
                return false;
            } else if(Subscript != t.Subscript) {
                return false;
            } else if(Superscript != t.Superscript) {
                return false;
            } else if(Underline != t.Underline) {
                return false;
            } else if(ThemeFont != t.ThemeFont) {
                return false;
            } else if(Color.Equals(t.Color) == false) {
                return false;
            } else {
                // ThemeFont is equal on both sides here, so 0 means neither side uses a theme
                // font; only then are Name, compared case-sensitively and needing a non-null Name
                // on this side, and Size checked.
                if(ThemeFont == 0) {
                    if(Name.Equals(t.Name) == false) {
                        return false;
                    }
                    if(Size.Equals(t.Size) == false) {
                        return false;
                    }
                }
                return true;
            }
        }
        /// <summary>
        /// 比較を実施
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public FontFlag CompareTo(FontType t) {
            // Starts from zero and ORs in one bit for each field that differs.
            FontFlag f = new FontFlag();
            if(Bold != t.Bold) {
                f |= FontFlag.Bold;
            }
            if(Italic != t.Italic) {
                f |= FontFlag.Italic;
            }
            if(Strikethrough != t.Strikethrough) {
                f |= FontFlag.Strikethrough;
            }
            if(Subscript != t.Subscript) {
                f |= FontFlag.Subscript;
            }
            if(Superscript != t.Superscript) {
                f |= FontFlag.Superscript;
            }
            if(Underline != t.Underline) {
                f |= FontFlag.Underline;
            }
            if(ThemeFont != t.ThemeFont) {
                f |= FontFlag.ThemeFont;
            }
            // Name and Size are compared only when both sides have ThemeFont 0; when the theme
            // fonts differ, only the ThemeFont bit is set for them.
            if(ThemeFont == 0 && t.ThemeFont == 0) {
                // Null names count as empty, and the ordinal comparison is case-sensitive, so
                // "Arial" against "arial" sets Name.
                if(string.CompareOrdinal(Name ?? string.Empty, t.Name ?? string.Empty) !=0 ) {
                    f |= FontFlag.Name;
                }
                if(Size != t.Size) {
                    f |= FontFlag.Size;
                }
            }
            if(Color.Equals(t.Color) == false) {
                f |= FontFlag.Color;
                // The colour comparison's result is cast numerically to FontFlag and ORed in, so
                // its bits land in the same value next to the Color bit.
                f |= (FontFlag)Color.CompareTo(t.Color);
            }
            return f;
        }


    }

    /// <summary>
    /// Fill settings of a cell: a pattern code and the background and foreground colours.
    /// </summary>
    [Guid("3b80a3d6-4576-11e2-a2b2-c485081a6f2a")]
    public struct InteriorType {
        /// <summary>
        /// 塗りつぶしのスタイル。 xlNone : なし,xlSolid : ベタ。それ以外については、Excel関数のENUMに記載。
        /// </summary>
        public int Pattern;

        /// <summary>
        /// 背景
        /// </summary>
        public ColorType Background;

        /// <summary>
        /// 前景色
        /// </summary>
        public ColorType Foreground;


        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // The pattern is left-aligned and padded to five characters so that log lines stay
            // lined up.
            return $"Back:{Background.ToString()} Pattern:{Pattern,-5} Fore:{Foreground.ToString()}";
        }
        /// <summary>
        /// 同じかどうか
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public Boolean Equals(InteriorType t) {
            if(Pattern.Equals(t.Pattern) == false) {
                return false;
            }
            // When both sides use the pattern marked xlPatternNone, the colours are not compared
            // and the interiors count as equal.
            if(Pattern.Equals(-4142)) {  // xlPatternNone
                return true;
            }
            return Background.Equals(t.Background) && Foreground.Equals(t.Foreground);
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public InteriorFlag CompareTo(InteriorType t) {
            InteriorFlag rtn=new InteriorFlag();
            // The else-if chain reports only the first difference, in the order Background,
            // Pattern, Foreground; for example, a change in both background and pattern gives only
            // Background bits. This method does not skip the colours for the no-pattern case as
            // Equals does.
            if(Background.Equals(t.Background) == false) {
                rtn |= InteriorFlag.Background;
                // The detail bits from the colour comparison are cast numerically into
                // InteriorFlag and merged in, in the same way as for fonts.
                rtn |= (InteriorFlag)Background.CompareTo(t.Background);
            } else if(Pattern.Equals(t.Pattern) == false) {
                rtn |= InteriorFlag.Pattern;
            } else if(Foreground.Equals(t.Foreground) == false) {
                rtn |= InteriorFlag.Foreground;
                rtn |= (InteriorFlag)Foreground.CompareTo(t.Foreground);
            }
            return rtn;
        }
    }

    /// <summary>
    /// The four cell edges, one BorderType each, in the order left, right, top, bottom as given by
    /// the field comments.
    /// </summary>
    [Guid("3b80a3d7-4576-11e2-a2b2-c485081a6f2a")]
    public struct BordersType {   
        /// <summary>
        /// XlBordersIndex.xlEdgeLeft
        /// </summary>
        public BorderType Border1;

        /// <summary>
        /// XlBordersIndex.xlEdgeRight
        /// </summary>
        public BorderType Border2;

        /// <summary>
        /// XlBordersIndex.xlEdgeTop
        /// </summary>
        public BorderType Border3;

        /// <summary>
        /// XlBordersIndex.xlEdgeBottom
        /// </summary>
        public BorderType Border4;


        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return $"B1:{Border1.ToString()} B2:{Border2.ToString()} B3:{Border3.ToString()} B4:{Border4.ToString()}";
        }
        /// <summary>
        /// 同じかどうか
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public Boolean Equals(BordersType t) {
            // Short-circuits at the first edge that differs, using BorderType.Equals.
            return Border1.Equals(t.Border1) && Border2.Equals(t.Border2) && Border3.Equals(t.Border3) && Border4.Equals(t.Border4);
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public BordersFlag CompareTo(BordersType t) {
            // Each differing edge sets its own bit: Border1 sets LeftBorder, Border2 RightBorder,
            // Border3 TopBorder and Border4 BottomBorder. Only BorderType.Equals is used, so the
            // weight and colour detail from BorderType.CompareTo is not carried into the result.
            BordersFlag rtn=new BordersFlag();
            if(Border1.Equals(t.Border1) == false) {
                rtn |= BordersFlag.LeftBorder;
            }
            if(Border2.Equals(t.Border2) == false) {
                rtn |= BordersFlag.RightBorder;
            }
            if(Border3.Equals(t.Border3) == false) {
                rtn |= BordersFlag.TopBorder;
            }
            if(Border4.Equals(t.Border4) == false) {
                rtn |= BordersFlag.BottomBorder;
            }
            return rtn;
        }
    }

    [Guid("3b80a3d8-4576-11e2-a2b2-c485081a6f2a")]
    public struct BorderType {   
        /// <summary>
        /// XlLineStyle型。
        /// XlLineStyle.xlContinuous は標準の罫線、を表し、実線を表します。
        /// </summary>
        public int LineStyle;

        /// <summary>
        /// XlBorderWeight型。
        /// 罫線（線の太さが指定されている場合）の太さを示す値を取得または設定します。
        /// </summary>
        public int Weight;  

        /// <summary>
        /// 色情報
        /// </summary>
        public ColorType Color;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return $"Line:{LineStyle} Weight:{Weight} Color:{Color.ToString()}" ;
        }
        /// <summary>
        /// Compares the line style first and stops there if it differs.
        /// </summary>
        public Boolean Equals(BorderType t) {
            if(LineStyle.Equals(t.LineStyle)== false) {
                return false;
            }
            // Both line styles are equal here, so when they are 0, weight and colour are ignored
            // and the borders count as equal.
            if(LineStyle.Equals(0)){
                return true;
            }
            if(Weight.Equals(t.Weight) == false) {
                return false;
            }
            if(Color.Equals(t.Color)==false) {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Reports each difference as its own BorderFlag bit, using the same rules as Equals.
        /// </summary>
        public BorderFlag CompareTo(BorderType t) {
            BorderFlag rtn=new BorderFlag();
            if(LineStyle.Equals(t.LineStyle)==false) {
                rtn |= BorderFlag.LineStyle;
            }
            // Only this side's LineStyle is tested; for example, this side 0 against the other
            // side 1 sets only LineStyle, while this side 1 against the other side 0 also compares
            // weight and colour.
            if(LineStyle.Equals(0) == false) {
                if(Weight.Equals(t.Weight) == false) {
                    rtn |= BorderFlag.Weight;
                }
                if(Color.Equals(t.Color) == false) {
                    rtn |= BorderFlag.Color;
                }
            }
            return rtn;
        }
    }


}
