// Stand-in for the Infragistics controls (Infragistics.Win, Infragistics.Win.Misc), which can't be had here.
// Only the members that Principal (AtualizaCLR, DesatualizaCLR) sets: a label whose Appearance
// (BackColor, ForeColor, TextHAlignAsString, TextVAlignAsString) and BorderStyleInner show on screen.
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.Win
{
    public enum UIElementBorderStyle { None, InsetSoft }

    public class Appearance
    {
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public string TextHAlignAsString { get; set; }
        public string TextVAlignAsString { get; set; }
    }
}

namespace Infragistics.Win.Misc
{
    public class UltraLabel : Label
    {
        private Appearance appearance = new Appearance();
        private UIElementBorderStyle borderStyleInner = UIElementBorderStyle.None;

        public Appearance Appearance
        {
            get { return appearance; }
            set
            {
                appearance = value ?? new Appearance();
                if (!appearance.BackColor.IsEmpty) BackColor = appearance.BackColor;
                if (!appearance.ForeColor.IsEmpty) ForeColor = appearance.ForeColor;
                TextAlign = Alinhamento(appearance.TextHAlignAsString, appearance.TextVAlignAsString);
            }
        }

        public UIElementBorderStyle BorderStyleInner
        {
            get { return borderStyleInner; }
            set
            {
                borderStyleInner = value;
                BorderStyle = value == UIElementBorderStyle.InsetSoft ? BorderStyle.Fixed3D : BorderStyle.None;
            }
        }

        private static ContentAlignment Alinhamento(string h, string v)
        {
            int coluna = h == "Center" ? 1 : h == "Right" ? 2 : 0;
            int linha = v == "Middle" ? 1 : v == "Bottom" ? 2 : 0;
            // ContentAlignment: TopLeft = 1, doubling along the row, and each row is 16 times the one above.
            return (ContentAlignment)((1 << coluna) << (4 * linha));
        }
    }
}
