/*
 * Hands out a brand-new ClientLibEmService on every GetInstance call, so no two callers share one.
 */
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using SDRClient;

namespace DorneVik.DAO.Impl.DataReplication
{
    public class ClientLibEmServicePrototypeFactory :EmServiceFactory
    {
        public EmService GetInstance()
        {
            return (new ClientLibEmService());
        }
    }
}
