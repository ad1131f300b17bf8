/*
 * Runs one Service1 instance under the Windows service controller until the service stops.
 */
using System.ServiceProcess;

namespace SecManSrv {
    static class Program {
        static void Main() {
            ServiceBase.Run(new ServiceBase[] { new Service1() });
        }
    }
}
