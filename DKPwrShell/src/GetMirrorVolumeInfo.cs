/*
 * Reports the mirror state of one volume on a node. It resolves the node's short host name, reads
 * the volume's mirror role and target list, writes a verbose line for each mirror relationship and
 * then outputs the volume info object. A missing service becomes a warning, and any other
 * ApplicationException becomes a warning laid out like the verbose lines.
 */
using System;
using DorneVik.Model.DataReplication;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using System.Management.Automation;
using DorneVik.DAO.DataReplication.Exception;

namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.Get, "DataKeeperVolumeInfo")]
    public class GetMirrorVolumeInfo : Cmdlet 
    {
        private string _node;
        [Parameter(Position = 0, Mandatory = true)]
        public string Node
        {
            get { return _node; }
            set { _node = value; }
        }

        private string _volume;
        [Parameter(Position = 1, Mandatory = true)]
        public string Volume
        {
            get { return _volume; }
            // Only the first character is kept and uppercased, so "e:" and "e" both become "E".
            set { _volume = value[0].ToString().ToUpper(); }
        }

        protected override void ProcessRecord()
        {
            DorneVik.DAO.DataReplication.SDRService srv;
            srv = new DorneVik.DAO.Impl.DataReplication.ClientLibrarySDRService(
                      new DorneVik.DAO.Impl.DataReplication.ClientLibEmServicePrototypeFactory()
                  );

            // Starts as the raw parameter so the error warning still has a name if the service
            // lookup fails.
            string node = Node;
            try
            {
                node = srv.getServiceInfo(Node).ServerDNSName;
                node = GetHostname(node);

                // The volume query uses the Node parameter as given; the shortened name is only
                // used in messages.
                VolumeInfo vinfo = srv.getVolumeInfo(Node, Volume);

                MirrorRole role = vinfo.MirrorRole;
                int iRole = (int)role;
                string target = "";
                if (vinfo.TargetList.Count > 0)
                {
                    target = vinfo.TargetList[0].TargetSystem;
                    // On a target, the first target entry names the other system, so the two names
                    // are swapped to print that system first and the local host second, and only
                    // one line is written.
                    if (role == MirrorRole.Target)
                    {
                        string system = node;
                        node = target;
                        target = system;
                        WriteMessage(Volume, iRole, node, target, (int)vinfo.TargetList[0].MirrorState);
                    }
                    else
                        foreach (TargetInfo ti in vinfo.TargetList)
                        {
                            target = ti.TargetSystem;
                            WriteMessage(Volume, iRole, node, target, (int)ti.MirrorState);
                        }
                }
                else
                    WriteMessage(Volume, iRole, node, "", 0);

                WriteObject(vinfo);
            }
            catch (ServiceNotFoundException snfe)
            {
                WriteWarning(snfe.Message);
            }
            catch (ApplicationException appe)
            {
                WriteErrorMessage(appe, Volume, 0, node, 0);
            }
        }

        private void WriteErrorMessage(ApplicationException e, string volume, int role, string system, int mirrorState)
        {
            WriteWarning(Volume + ": " + role.ToString() + " " + system + " " + mirrorState.ToString() + ": " + e.Message);
        }

        private void WriteMessage(string volume, int role, string system, string target, int mirrorState)
        {
            WriteVerbose(volume + ": " + role.ToString() + " " + system + " " + target + " " + mirrorState.ToString());
        }

        /// <summary>
        /// Cuts at the first dot: "node1.corp.local" gives "node1". A name with no dot, or one
        /// starting with a dot (index 0), comes back unchanged.
        /// </summary>
        private string GetHostname(string fqdn)
        {
            string retStr = "";
            int index = fqdn.IndexOf(".");
            if (index > 0)
            {
                retStr = fqdn.Substring(0, index);
            }
            else
            {
                retStr = fqdn;
            }
            return retStr;
        }
    }

}
