using Microsoft.VisualBasic.ApplicationServices;

namespace JalleRiaService.My
{
    /// <summary>What the conversion from Visual Basic kept of My: the service's own assembly info,
    /// so its folder is the one of JalleRiaService.exe whatever process hosts it.</summary>
    internal static class MyProject
    {
        internal static class Application
        {
            internal static readonly AssemblyInfo Info = new AssemblyInfo(typeof(MyProject).Assembly);
        }
    }
}
