using System;
using System.Runtime.InteropServices;

namespace Dorveren.Com {
    /// <summary>
    /// 色情報 (Font.Color, Interior.Color, Interior.PatternColor, Border.Color)
    /// </summary>
    public struct ColorType {
        /// <summary>
        /// RGB値。Excelと同じくBGRの順 (赤は 255)
        /// </summary>
        public int Color;

        /// <summary>
        /// パレットの番号 (xlColorIndexNone : -4142, xlColorIndexAutomatic : -4105)
        /// </summary>
        public int ColorIndex;

        /// <summary>
        /// テーマの色 (XlThemeColor)。0 はテーマなし
        /// </summary>
        public int ThemeColor;

        /// <summary>
        /// 明るさ -1 (暗い) から 1 (明るい)
        /// </summary>
        public double TintAndShade;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // Color is printed as #RRGGBB, so red shows as #FF0000 rather than 255.
            return $"#{Color & 0xFF:X2}{(Color >> 8) & 0xFF:X2}{(Color >> 16) & 0xFF:X2} Index:{ColorIndex} Theme:{ThemeColor} Shade:{TintAndShade}";
        }
        /// <summary>
        /// 同じかどうか
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public Boolean Equals(ColorType t) {
            return CompareTo(t) == ColorFlag.None;
        }
        /// <summary>
        /// 比較。FontFlag と InteriorFlag にキャストされる
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public ColorFlag CompareTo(ColorType t) {
            ColorFlag rtn = ColorFlag.None;
            if(Color != t.Color) {
                rtn |= ColorFlag.Value;
            }
            if(ColorIndex != t.ColorIndex) {
                rtn |= ColorFlag.Index;
            }
            if(ThemeColor != t.ThemeColor) {
                rtn |= ColorFlag.Theme;
            }
            if(TintAndShade != t.TintAndShade) {
                rtn |= ColorFlag.Shade;
            }
            return rtn;
        }
    }

    /// <summary>
    /// 保護情報
    /// </summary>
    public struct ProtectionType {
        /// <summary>
        /// ロック
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean Locked;

        /// <summary>
        /// 数式を表示しない (FormulaHidden)
        /// </summary>
        [MarshalAs(UnmanagedType.VariantBool)]
        public Boolean FormulaHidden;

        /// <summary>
        /// 文字列
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return $"Locked:{(Locked ? 1 : 0)} Hidden:{(FormulaHidden ? 1 : 0)}";
        }
        /// <summary>
        /// 比較
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public ProtectionFlag CompareTo(ProtectionType t) {
            ProtectionFlag rtn = ProtectionFlag.None;
            if(Locked != t.Locked) {
                rtn |= ProtectionFlag.Locked;
            }
            if(FormulaHidden != t.FormulaHidden) {
                rtn |= ProtectionFlag.Hidden;
            }
            return rtn;
        }
    }
}
