/*
 * Defines the enumerations for a mirror's role, state and type and for resync progress. Each one
 * reserves -1 for Invalid and 0 for a none or unknown value, numbers its real values upward from
 * 1, and ends with LastEntry.
 */
namespace DorneVik.Model.DataReplication
{
    public enum MirrorRole
    {
        Invalid = -1,
        None = 0,
        Source,
        Target,
        /// <summary>
        /// LastEntry is 3 here, one past Target.
        /// </summary>
        LastEntry
    };

    public enum MirrorState
    {
        Invalid = -1,
        None = 0,
        Mirror,
        Resync,
        Broken,
        Paused,
        ResyncPending,
        LastEntry
    };

    public enum MirrorType
    {
        Invalid = -1,
        None = 0,
        Sync,
        Async,
        Batch,
        LastEntry
    }

    public enum ResyncPhase
    {
        Invalid = -1,
        Unknown = 0,
        Initial,
        Update,
        Done,
        LastEntry
    };
}
