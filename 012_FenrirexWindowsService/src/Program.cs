using System.ServiceProcess;

namespace Fenrirex.WindowsService
{
    /// <summary>
    /// The service's start: runs Service under the service control manager (here mono-service).
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            ServiceBase.Run(new Service());
        }
    }
}
