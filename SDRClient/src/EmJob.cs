using System;
using System.Collections.Generic;

namespace SDRClient
{
    /// <summary>
    /// A job as the service stores it: one EmEndpoint per volume pair. Endpoints is never null.
    /// </summary>
    public class EmJob
    {
        public String Id { get; set; }
        public String Name { get; set; }
        public String Description { get; set; }
        public List<EmEndpoint> Endpoints { get; set; } = new List<EmEndpoint>();
    }
}
