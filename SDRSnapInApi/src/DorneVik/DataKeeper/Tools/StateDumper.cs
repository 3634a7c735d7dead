/*
 * Writes an XML-like text snapshot of an SDR DataKeeper service to the log at Info level, then
 * asks the service to dump its own internal state. Jobs come first, each with its mirrors, then
 * servers, each with its volumes and those volumes' mirrors. Every object is labelled by its hash
 * code, and the attributes sourceref, targetref, jobref and serverref repeat those hash codes so
 * that entries in different sections can be matched to one another.
 */
using System;
using System.Linq;
using System.Text;
using DorneVik.DataKeeper.SDR;
using log4net;

namespace DorneVik.DataKeeper.Tools
{
    public class StateDumper
    {
        /// <summary>
        /// Set once by the constructor and never reassigned, so it is non-null for the life of the
        /// dumper.
        /// </summary>
        private DorneVik.DataKeeper.SDR.SDRDataKeeperService service = null;
        private static readonly ILog log = LogManager.GetLogger(typeof(StateDumper));

        public StateDumper(SDRDataKeeperService service)
        {
            // A null service is rejected here so that dumpServiceState can use the field without
            // checking it; the exception thrown is NullReferenceException with this message.
            if (service == null)
            {
                throw new NullReferenceException("The SDR service reference can't be null");
            }
            this.service = service;
        }

        /// <summary>
        /// Generates a full XML serialization of the service objects and writes it to the log.
        /// </summary>
        public void dumpServiceState()
        {
            // If Info logging is off, the builder is never appended to and is discarded unused.
            System.Text.StringBuilder sb = new StringBuilder();

            // The whole object-graph walk is skipped when Info is disabled, but dumpInternalState
            // at the end still runs in either case.
            if (log.IsInfoEnabled)
            {

                sb.Append("<objectstate>\n");

                // Jobs

                sb.Append("  <jobs>\n");

                // The foreach casts each element to the SDR Job class, so an element of any other
                // IJob type would throw InvalidCastException and end the dump.
                foreach (DorneVik.DataKeeper.SDR.Job j in service.Jobs)
                {
                    // This hash code is the value that each mirror's jobref attribute carries,
                    // both here and in the servers section.
                    sb.Append("    <job id=\"" + j.GetHashCode().ToString() + "\" ");
                    sb.Append("jobid=\"" + j.JobId + "\" ");
                    sb.Append("name=\"" + j.Name + "\" ");
                    sb.Append("status=\"" + j.Status.ToString() + "\" ");
                    sb.Append("removable=\"" + j.Removable.ToString() + "\" ");
                    sb.Append("iscommited=\"" + j.IsCommitted.ToString() + "\" ");
                    sb.Append("description=\"" + j.Description + "\">\n");

                    sb.Append("      <mirrors>\n");

                    foreach (DorneVik.DataKeeper.SDR.Mirror m in j.Mirrors)
                    {
                        sb.Append("        <mirror id=\"" + m.GetHashCode().ToString() + "\" ");
                        sb.Append("sourceref=\"" + m.Source.GetHashCode().ToString() + "\" ");
                        sb.Append("targetref=\"" + m.Target.GetHashCode().ToString() + "\" ");
                        // Source, Target and both network connections are dereferenced, so each
                        // must be non-null for the dump to complete.
                        sb.Append("sourceaddress=\"" + m.SourceNetworkConnection.IPAddress.ToString() + "\" ");
                        sb.Append("targetaddress=\"" + m.TargetNetworkConnection.IPAddress.ToString() + "\" ");
                        sb.Append("compression=\"" + m.Compression.ToString() + "\" ");
                        sb.Append("bandwidthlimit=\"" + m.MaxBandwidthKbps.ToString() + "\" ");
                        sb.Append("resyncremaining=\"" + m.ResyncBytesRemaining.ToString() + "\" ");
                        sb.Append("removable=\"" + m.Removable.ToString() + "\" ");
                        sb.Append("state=\"" + m.State.ToString() + "\" ");
                        sb.Append("isasynchronous=\"" + m.IsAsynchronous.ToString() + "\" ");
                        // Writes the literal text "null" when the mirror has no job, and otherwise
                        // writes the job's hash code.
                        sb.Append("jobref=\"" + (m.Job == null ? "null" : m.Job.GetHashCode().ToString()) + "\"/>\n");
                    }

                    sb.Append("      </mirrors>\n");
                    sb.Append("    </job>\n");
                }

                sb.Append("  </jobs>\n");

                // Servers

                sb.Append("  <servers>\n");

                foreach (DorneVik.DataKeeper.SDR.Server s in service.Servers)
                {
                    sb.Append("    <server id=\"" + s.GetHashCode().ToString() + "\" ");
                    sb.Append("address=\"" + s.Address + "\" ");
                    sb.Append("name=\"" + s.Name + "\" ");
                    sb.Append("status=\"" + s.Status.ToString() + "\" ");
                    sb.Append("isalive=\"" + s.IsAlive.ToString() + "\" ");
                    // Service information and network connections are not serialized; the literal
                    // text "skipped" marks their place.
                    sb.Append("serviceinfo=\"skipped\" ");
                    sb.Append("networks=\"skipped\">\n");

                    sb.Append("      <volumes>\n");

                    foreach (DorneVik.DataKeeper.SDR.Volume v in s.Volumes)
                    {
                        sb.Append("        <volume id=\"" + v.GetHashCode().ToString() + "\" ");
                        sb.Append("filesystem=\"" + v.FileSystem + "\" ");
                        sb.Append("lastmodified=\"" + v.LastModified.ToString() + "\" ");
                        sb.Append("mirrorole=\"" + v.MirrorRole.ToString() + "\" ");
                        sb.Append("name=\"" + v.Name + "\" ");
                        sb.Append("path=\"" + v.Path + "\" ");
                        sb.Append("status=\"" + v.Status.ToString() + "\" ");
                        sb.Append("totalsize=\"" + v.TotalSize.ToString() + "\" ");
                        sb.Append("attributes=\"" + v.Attributes.ToString() + "\" ");
                        sb.Append("signature=\"" + v.Signature + "\" ");
                        // This matches the id of the enclosing server element when the volume's
                        // Server is that same server object.
                        sb.Append("serverref=\"" + v.Server.GetHashCode().ToString() + "\">\n");

                        sb.Append("          <mirrors>\n");

                        foreach (DorneVik.DataKeeper.SDR.Mirror m in v.Mirrors)
                        {
                            // A mirror that has a job gets only its id and jobref here, because
                            // its full attributes are written under its job. A mirror without a
                            // job gets the same full attribute set that the jobs section uses.
                            if (m.Job != null)
                            {
                                sb.Append("            <mirror ref=\"" + m.GetHashCode().ToString() + "\" jobref=\"" + m.Job.GetHashCode().ToString() + "\"/>\n");
                            }
                            else
                            {
                                sb.Append("            <mirror id=\"" + m.GetHashCode().ToString() + "\" ");
                                sb.Append("sourceref=\"" + m.Source.GetHashCode().ToString() + "\" ");
                                sb.Append("targetref=\"" + m.Target.GetHashCode().ToString() + "\" ");
                                sb.Append("sourceaddress=\"" + m.SourceNetworkConnection.IPAddress.ToString() + "\" ");
                                sb.Append("targetaddress=\"" + m.TargetNetworkConnection.IPAddress.ToString() + "\" ");
                                sb.Append("compression=\"" + m.Compression.ToString() + "\" ");
                                sb.Append("bandwidthlimit=\"" + m.MaxBandwidthKbps.ToString() + "\" ");
                                sb.Append("resyncremaining=\"" + m.ResyncBytesRemaining.ToString() + "\" ");
                                sb.Append("removable=\"" + m.Removable.ToString() + "\" ");
                                sb.Append("state=\"" + m.State.ToString() + "\" ");
                                sb.Append("isasynchronous=\"" + m.IsAsynchronous.ToString() + "\" ");
                                // In this branch Job is always null, so this attribute always
                                // reads "null".
                                sb.Append("jobref=\"" + (m.Job == null ? "null" : m.Job.GetHashCode().ToString()) + "\"/>\n");
                            }
                        }
                        sb.Append("          </mirrors>\n");
                        sb.Append("        </volume>\n");
                    }
                    sb.Append("      </volumes>\n");
                    sb.Append("    </server>\n");
                }
                sb.Append("  </servers>\n");
                sb.Append("</objectstate>\n");

                // The snapshot is emitted as one Info entry, so it stays together in the log.
                log.Info(sb.ToString());
            }
            // Runs after the snapshot and regardless of log level, letting the service report its
            // own state.
            service.dumpInternalState();
        }

    }
}
