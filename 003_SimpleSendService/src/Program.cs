using System.ServiceProcess;

namespace SimpleSendService {
    /// <summary>
    /// Registers the one service with the service control manager; ServiceBase.Run blocks until the
    /// service stops.
    /// </summary>
    static class Program {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main() {
            ServiceBase[] ServicesToRun;

            ServicesToRun = new ServiceBase[] 
			{ 
				new SimpleSendService() 
			};

            ServiceBase.Run(ServicesToRun);

        }
    }
}
