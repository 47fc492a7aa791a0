// Stand-in for the DevExpress WinForms controls that VelviRo's Form1 uses: DevExpress is not served
// by any registry, so these are plain Windows Forms subclasses with only the members Form1 calls.
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.Utils.Svg;

namespace DevExpress.Utils.Svg
{
    /// <summary>An SVG picture kept as its text.</summary>
    public class SvgImage
    {
        public SvgImage(Stream stream)
        {
            using (var reader = new StreamReader(stream)) Text = reader.ReadToEnd();
        }

        public string Text { get; }
    }
}

namespace DevExpress.LookAndFeel
{
    /// <summary>Only here so that the namespace Form1 imports exists; Form1 calls nothing of it.</summary>
    public static class UserLookAndFeel
    {
    }
}

namespace DevExpress.XtraEditors
{
    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }
    }

    public class AppearanceObject
    {
        public Color BackColor { get; set; }
        public AppearanceOptions Options { get; } = new AppearanceOptions();
    }

    /// <summary>A form whose Appearance.BackColor is applied when Options.UseBackColor is set.</summary>
    public class XtraForm : Form
    {
        public AppearanceObject Appearance { get; } = new AppearanceObject();

        protected override void OnLoad(System.EventArgs e)
        {
            if (Appearance.Options.UseBackColor) BackColor = Appearance.BackColor;
            base.OnLoad(e);
        }
    }

    public class SimpleButtonImageOptions
    {
        public SvgImage SvgImage { get; set; }
    }

    public class SimpleButton : Button
    {
        public SimpleButtonImageOptions ImageOptions { get; } = new SimpleButtonImageOptions();
    }

    /// <summary>A label that sizes itself to its text, as the DevExpress one does.</summary>
    public class LabelControl : Label
    {
        public LabelControl()
        {
            AutoSize = true;
        }
    }
}
