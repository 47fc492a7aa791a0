using DevExpress.Utils.Svg;

namespace VelviRo.My.Resources
{
    internal static class Resources
    {
        /// <summary>The update button's picture, a blank placeholder SVG.</summary>
        internal static SvgImage managequeries =>
            new SvgImage(typeof(Resources).Assembly.GetManifestResourceStream("VelviRo.Resources.managequeries.svg"));
    }
}
