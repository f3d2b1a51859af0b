/*
 * Holds formatting settings for a piece of text: alignment, optional back and fore colors, bold,
 * italic and underline flags, and a size. Every setter hands its field to SetProperty inherited
 * from NotifyBase. A new instance is left-aligned at Normal size, with no colors and all flags
 * false.
 */
using System.Drawing;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;

namespace DalnoFen.Models.BriteNex
{
    public class TextStyle : NotifyBase, ITextStyle
    {
        private TextAlignmentEnum alignment = TextAlignmentEnum.Left;
        private Color? backColor;
        private Color? foreColor;
        private bool isBold;
        private bool isItalic;
        private bool isUnderline;
        private TextSizeEnum size = TextSizeEnum.Normal;

        public TextAlignmentEnum Alignment { get => alignment; set => SetProperty(ref alignment, value); }

        public Color? BackColor { get => backColor; set => SetProperty(ref backColor, value); }

        public Color? ForeColor { get => foreColor; set => SetProperty(ref foreColor, value); }

        public bool IsBold { get => isBold; set => SetProperty(ref isBold, value); }

        public bool IsItalic { get => isItalic; set => SetProperty(ref isItalic, value); }

        public bool IsUnderline { get => isUnderline; set => SetProperty(ref isUnderline, value); }

        public TextSizeEnum Size { get => size; set => SetProperty(ref size, value); }
    }
}
