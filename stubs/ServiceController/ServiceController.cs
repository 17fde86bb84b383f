// Stand-in for System.ServiceProcess.ServiceController (Mono's throws NotImplementedException): only what DataWarehouseTray calls.
namespace System.ServiceProcess
{
    public class ServiceController
    {
        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; }
    }
}
