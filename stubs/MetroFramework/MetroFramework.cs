// Stands in for MetroModernUI (MetroFramework.dll, namespaces MetroFramework, .Forms, .Controls), which is
// not served. Only what FacturacionElectronica and Sistema use: each Metro control is the matching
// WinForms control plus the Metro-only properties their designers set; MetroMessageBox is a MessageBox.
using System.Drawing;
using System.Windows.Forms;

namespace MetroFramework
{
    public enum MetroColorStyle { Default, Blue, Green }
    public enum MetroThemeStyle { Default, Light }
    public enum MetroLabelSize { Medium, Tall }
    public enum MetroLinkSize { Small, Tall }
    public enum MetroLinkWeight { Regular }
    public enum MetroTileTextSize { Medium, Tall }
    public enum MetroTileTextWeight { Regular, Bold }

    public static class MetroMessageBox
    {
        // height: the Metro box's band height; a plain message box sizes itself.
        public static DialogResult Show(IWin32Window owner, string message, string title,
            MessageBoxButtons buttons, MessageBoxIcon icon, int height)
        {
            return MessageBox.Show(owner, message, title, buttons, icon);
        }
    }

    // The Metro accent colours of the styles used.
    internal static class MetroColores
    {
        internal static Color De(MetroColorStyle style)
        {
            switch (style)
            {
                case MetroColorStyle.Green: return Color.FromArgb(0, 177, 89);
                default: return Color.FromArgb(0, 174, 219);
            }
        }
    }
}

namespace MetroFramework.Forms
{
    public class MetroForm : Form
    {
        /// <summary>
        /// Style is only stored in this stub; MetroFramework paints the form's accent in this
        /// colour.
        /// </summary>
        public MetroColorStyle Style { get; set; }
    }
}

namespace MetroFramework.Controls
{
    public class MetroButton : Button
    {
        public MetroColorStyle Style { get; set; }
        /// <summary>
        /// UseSelectable only stores its value in every control of this stub; in MetroFramework it
        /// decides whether the control can take focus.
        /// </summary>
        public bool UseSelectable { get; set; }
    }

    public class MetroLabel : Label
    {
        private MetroLabelSize fontSize = MetroLabelSize.Medium;
        public MetroLabelSize FontSize
        {
            get { return fontSize; }
            set { fontSize = value; if (value == MetroLabelSize.Tall) Font = new Font(Font.FontFamily, 13.5f); }
        }
    }

    public class MetroLink : Button
    {
        private MetroLinkSize fontSize = MetroLinkSize.Small;
        public MetroLinkSize FontSize
        {
            get { return fontSize; }
            set { fontSize = value; if (value == MetroLinkSize.Tall) Font = new Font(Font.FontFamily, 13.5f, Font.Style); }
        }
        public MetroLinkWeight FontWeight { get; set; }
        public bool UseCustomBackColor { get; set; }
        public bool UseCustomForeColor { get; set; }
        public bool UseSelectable { get; set; }

        public MetroLink() { FlatStyle = FlatStyle.Flat; FlatAppearance.BorderSize = 0; }
    }

    public class MetroTile : Button
    {
        private MetroColorStyle style;
        public Control ActiveControl { get; set; }
        public MetroColorStyle Style
        {
            get { return style; }
            set { style = value; BackColor = MetroColores.De(value); }
        }
        public ContentAlignment TileImageAlign { get; set; }
        public MetroTileTextSize TileTextFontSize { get; set; }
        public MetroTileTextWeight TileTextFontWeight
        {
            get { return Font.Bold ? MetroTileTextWeight.Bold : MetroTileTextWeight.Regular; }
            set { Font = new Font(Font, value == MetroTileTextWeight.Bold ? FontStyle.Bold : FontStyle.Regular); }
        }
        public bool UseSelectable { get; set; }

        public MetroTile()
        {
            FlatStyle = FlatStyle.Flat; FlatAppearance.BorderSize = 0;
            ForeColor = Color.White; Style = MetroColorStyle.Blue;
        }
    }

    public class MetroTextBox : TextBox
    {
        // The Metro box's built-in side button (hidden in every designer here).
        public class MetroTextButton : Button
        {
            public MetroColorStyle Style { get; set; }
            public MetroThemeStyle Theme { get; set; }
            public bool UseSelectable { get; set; }
        }

        private readonly MetroTextButton customButton = new MetroTextButton();
        public MetroTextButton CustomButton { get { return customButton; } }
        public bool UseSelectable { get; set; }
        /// <summary>
        /// The watermark settings are kept but nothing is drawn, and there is no watermark text,
        /// whereas a MetroTextBox shows its watermark while it is empty.
        /// </summary>
        public Color WaterMarkColor { get; set; }
        public Font WaterMarkFont { get; set; }
    }

    public class MetroComboBox : ComboBox
    {
        public bool UseSelectable { get; set; }
    }

    public class MetroPanel : Panel
    {
    }
}
