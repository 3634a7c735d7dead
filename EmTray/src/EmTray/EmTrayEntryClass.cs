/*
 * Builds a replication service and runs the tray app's message loop with it until exit.
 */
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using System.Windows.Forms;

namespace EmTray
{
    public class EmTrayEntryClass
    {
        public static void Main()
        {
            // Application.Run blocks until the message loop ends.
            Application.Run(new SysTrayApp(_initDKClient()));
        }
        private static SDRService _initDKClient() {
            return new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory());
            
        }
    }
}
