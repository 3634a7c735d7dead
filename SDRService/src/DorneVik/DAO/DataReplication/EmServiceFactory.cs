/*
 * Declares a factory contract that hands out an EmService instance.
 */
using log4net;
using SDRClient;
using DorneVik.DataKeeper;

namespace DorneVik.DAO.DataReplication
{
    public interface EmServiceFactory
    {
        EmService GetInstance();
    }
}
