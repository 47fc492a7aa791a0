using Microsoft.VisualBasic.ApplicationServices;

namespace VelviRo.My
{
    /// <summary>What the conversion from Visual Basic kept of My: the program's own assembly info.</summary>
    internal static class MyProject
    {
        internal static class Application
        {
            internal static readonly AssemblyInfo Info = new AssemblyInfo(typeof(MyProject).Assembly);
        }
    }
}
