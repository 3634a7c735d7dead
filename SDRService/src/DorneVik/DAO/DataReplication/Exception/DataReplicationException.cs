namespace DorneVik.DAO.DataReplication.Exception
{
	/// <summary>
	/// Each exception type here offers the three usual constructors: none, a message, and a message
	/// with a cause.
	/// </summary>
	public class InvalidConfigurationException : System.ApplicationException
	{
		public InvalidConfigurationException() : base() { }
		public InvalidConfigurationException(string msg) : base(msg) { }
		public InvalidConfigurationException(string msg, System.Exception cause) : base (msg, cause) { }
	}

    /// <summary>
    /// This exception is currently used when the web service specified does
    /// not have any provider we know how to interpret.
    /// </summary>
    public class ServiceNotFoundException : System.ApplicationException
    {
        public ServiceNotFoundException() : base() { }
        public ServiceNotFoundException(string msg) : base(msg) { }
        public ServiceNotFoundException(string msg, System.Exception cause) : base(msg, cause) { }
    }

    /// <summary>
    /// This exception is currently used when the web service specified
    /// cannot be found.
    /// </summary>
    public class ServiceNoLongerAvailableException : System.ApplicationException
    {
        public ServiceNoLongerAvailableException() : base() { }
        public ServiceNoLongerAvailableException(string msg) : base(msg) { }
        public ServiceNoLongerAvailableException(string msg, System.Exception cause) : base(msg, cause) { }
    }

    /// <summary>
    /// This exception is currently used when the configured or discovered
    /// web service cannot communicate due to overloaded server message queue.
    /// </summary>
    public class ServiceTooBusyException : System.ApplicationException
    {
        public ServiceTooBusyException() : base() { }
        public ServiceTooBusyException(string msg) : base(msg) { }
        public ServiceTooBusyException(string msg, System.Exception cause) : base(msg, cause) { }
    }

    /// <summary>
    /// This exception is currently used when an attempt is made to assign
    /// a volume to a job but another job exists that already also uses
    /// the volume.
    /// 
    /// There exists a web service hard coded limitation that prevents
    /// volumes from being placed into more than one job.
    /// </summary>
    public class VolumeAlreadyAssignedException : System.ApplicationException
    {
        public VolumeAlreadyAssignedException() : base() { }
        public VolumeAlreadyAssignedException(string msg) : base(msg) { }
        public VolumeAlreadyAssignedException(string msg, System.Exception cause) : base(msg, cause) { }
    }
}
