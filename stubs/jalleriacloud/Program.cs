// Stand-in for jalleriacloud.exe, the suite's cloud client that JalleRiaService starts from its
// own folder (another program, not in this repo). It does nothing but stay running until it is
// ended, as the service expects of it.
using System.Threading;

namespace JalleRiaCloud
{
    public static class Program
    {
        public static void Main()
        {
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
