/*
 * Hands out one ClientLibEmService per factory object, created on the first GetInstance call and
 * returned to every later caller.
 */
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using SDRClient;

namespace DorneVik.DAO.Impl.DataReplication
{
    public class ClientLibEmServiceSingletonFactory : EmServiceFactory
    {
        private EmService instance;

        public EmService GetInstance()
        {
            // The lock keeps two threads that arrive together from each creating an instance on
            // the first call.
            lock (this)
            {
                if (instance == null)
                {
                    instance = new ClientLibEmService();
                }
            }
            return instance;
        }
    }
}
