/*
 * WPF value converters for a mirror report row. Each takes an IMirror and looks through its job's
 * SharedRelationships for volumes paired with the mirror's source or target, matched by path and
 * server name. One converter lists the partner volumes of the target. The other two then search
 * the job's PotentialMirrors for a pair linking that partner with the mirror's other end, and list
 * the partner-side connection IP. Each returns a duplicate-free List<string>, or an empty string
 * when nothing is found or the lookup fails before adding anything. None of them supports
 * ConvertBack.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using DorneVik.DataKeeper;
using DorneVik.Properties;
using System.Windows;
using Microsoft.ManagementConsole;
using Microsoft.ManagementConsole.Advanced;

namespace DorneVik.Shared
{
    public class TargetSharedRelationsMirrorConverter : System.Windows.Data.IValueConverter
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(TargetSharedRelationsMirrorConverter));
        /// <summary>
        /// One instance serves every row of the report, so each Convert call starts a new list: a
        /// row keeps the list it was given.
        /// </summary>
        List<string> targetSharedHosts = new List<string>();
        /// <summary>
        /// Supplies formattedString, which builds the server and path text that is both stored and
        /// compared for duplicates.
        /// </summary>
        CommonUtils commonUtils = new CommonUtils();
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // If an exception stops the loop partway, the catch logs it and the entries added so
            // far are still returned.
            targetSharedHosts = new List<string>();
            try
            {
                IMirror m = value as IMirror;
                foreach (var relation in m.Job.SharedRelationships)
                {
                    // A relationship counts when either of its volumes is the target, matched by
                    // both path and server name. The other volume of that pair is the one
                    // recorded.
                    if(relation.FirstVolume.Path == m.Target.Path && relation.FirstVolume.Server.Name == m.Target.Server.Name)
                    {
                        SetupTargetSharedSystems(relation.SecondVolume.Server.Name, relation.SecondVolume.Path);
                    }
                    else if(relation.SecondVolume.Path == m.Target.Path && relation.SecondVolume.Server.Name == m.Target.Server.Name)
                    {
                        SetupTargetSharedSystems(relation.FirstVolume.Server.Name, relation.FirstVolume.Path);
                    }
                }           
            }
            catch (Exception ex)
            {
                log.Error("Failed in JobOverviewReport.TargetSharedRelationsConverter", ex);
            }
            // A list is returned only when it has entries; otherwise the binding receives an empty
            // string, and a null or non-mirror value also ends here after the logged exception.
            if(targetSharedHosts == null || targetSharedHosts.Count == 0)
            {
                return "";
            }
            else
            {
                return targetSharedHosts;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Formats the pair once for the duplicate check and again for the add. Two relationships
        /// naming the same partner volume give one entry.
        /// </summary>
        void SetupTargetSharedSystems(string serverName, string path)
        {
            if (!targetSharedHosts.Contains(commonUtils.formattedString(serverName, path)))
            {
                targetSharedHosts.Add(commonUtils.formattedString(serverName, path));
            }
        }
    }

    public class SourceIPSharedRelationsMirrorConverter : System.Windows.Data.IValueConverter
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(SourceIPSharedRelationsMirrorConverter));
        /// <summary>
        /// A new list on each call, as in the target converter.
        /// </summary>
        List<string> sourceSharedIP = new List<string>();
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Reset on each call so that the list returned for one row is not changed by the next
            // row's conversion.
            sourceSharedIP = new List<string>();
            try
            {
                IMirror m = value as IMirror;
                foreach (var relation in m.Job.SharedRelationships)
                {
                    // The source is FirstVolume here, so the partner is relation.SecondVolume. The
                    // inner loop then looks for a potential mirror between that partner and the
                    // mirror's target.
                    if (relation.FirstVolume.Path == m.Source.Path && relation.FirstVolume.Server.Name == m.Source.Server.Name)
                    {
                        foreach (var ipRelation in m.Job.PotentialMirrors)
                        {
                            // Both orientations of the potential mirror are accepted. The IP is
                            // taken from the partner's end: FirstConnection when the partner is
                            // FirstVolume, SecondConnection when it is SecondVolume. For example,
                            // with source A:E, relation (A:E, B:E), target C:F and potential
                            // mirror (B:E, C:F), FirstConnection's IP is added.
                            if (ipRelation.FirstVolume.Path == relation.SecondVolume.Path &&
                                ipRelation.FirstVolume.Server.Name == relation.SecondVolume.Server.Name &&
                                ipRelation.SecondVolume.Path == m.Target.Path &&
                                ipRelation.SecondVolume.Server.Name == m.Target.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.FirstConnection.IPAddress.ToString());
                            }
                            else if (ipRelation.SecondVolume.Path == relation.SecondVolume.Path &&
                                ipRelation.SecondVolume.Server.Name == relation.SecondVolume.Server.Name &&
                                ipRelation.FirstVolume.Path == m.Target.Path &&
                                ipRelation.FirstVolume.Server.Name == m.Target.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.SecondConnection.IPAddress.ToString());
                            }
                        }
                    }
                    else if (relation.SecondVolume.Path == m.Source.Path && relation.SecondVolume.Server.Name == m.Source.Server.Name)
                    {
                        foreach (var ipRelation in m.Job.PotentialMirrors)
                        {
                            if (ipRelation.FirstVolume.Path == relation.FirstVolume.Path &&
                                ipRelation.FirstVolume.Server.Name == relation.FirstVolume.Server.Name &&
                                ipRelation.SecondVolume.Path == m.Target.Path &&
                                ipRelation.SecondVolume.Server.Name == m.Target.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.FirstConnection.IPAddress.ToString());
                            }
                            else if (ipRelation.SecondVolume.Path == relation.FirstVolume.Path &&
                                ipRelation.SecondVolume.Server.Name == relation.FirstVolume.Server.Name &&
                                ipRelation.FirstVolume.Path == m.Target.Path &&
                                ipRelation.FirstVolume.Server.Name == m.Target.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.SecondConnection.IPAddress.ToString());
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed in JobOverviewReport.SourceSharedIPConverter", ex);
            }
            if (sourceSharedIP == null || sourceSharedIP.Count == 0)
            {
                return "";
            }
            else
            {
                return sourceSharedIP;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Compares the address text, so one address reached through several relationships is
        /// listed once.
        /// </summary>
        void SetupIPSharedSystems(string ipAddr)
        {
            if (!sourceSharedIP.Contains(ipAddr))
            {
                sourceSharedIP.Add(ipAddr);
            }
        }
    }

    /// <summary>
    /// The counterpart of the source IP converter: it finds partners of the mirror's target and
    /// looks for potential mirrors between each partner and the mirror's source.
    /// </summary>
    public class TargetIPSharedRelationsMirrorConverter : System.Windows.Data.IValueConverter
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(TargetIPSharedRelationsMirrorConverter));
        List<string> targetSharedIP = new List<string>();
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A new list per call, for the same reason as in the other two converters.
            targetSharedIP = new List<string>();
            try
            {
                IMirror m = value as IMirror;
                foreach (var relation in m.Job.SharedRelationships)
                {
                    // Target is FirstVolume, so the partner is SecondVolume. A pair is accepted
                    // when the partner is at either end and the source is at the other, and the
                    // partner end's connection IP is added.
                    if (relation.FirstVolume.Path == m.Target.Path && relation.FirstVolume.Server.Name == m.Target.Server.Name)
                    {
                        foreach (var ipRelation in m.Job.PotentialMirrors)
                        {
                            if (ipRelation.FirstVolume.Path == relation.SecondVolume.Path &&
                                ipRelation.FirstVolume.Server.Name == relation.SecondVolume.Server.Name &&
                                ipRelation.SecondVolume.Path == m.Source.Path &&
                                ipRelation.SecondVolume.Server.Name == m.Source.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.FirstConnection.IPAddress.ToString());
                            }
                            else if (ipRelation.SecondVolume.Path == relation.SecondVolume.Path &&
                                ipRelation.SecondVolume.Server.Name == relation.SecondVolume.Server.Name &&
                                ipRelation.FirstVolume.Path == m.Source.Path &&
                                ipRelation.FirstVolume.Server.Name == m.Source.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.SecondConnection.IPAddress.ToString());
                            }
                        }
                    }
                    else if (relation.SecondVolume.Path == m.Target.Path && relation.SecondVolume.Server.Name == m.Target.Server.Name)
                    {
                        foreach (var ipRelation in m.Job.PotentialMirrors)
                        {
                            if (ipRelation.FirstVolume.Path == relation.FirstVolume.Path &&
                                ipRelation.FirstVolume.Server.Name == relation.FirstVolume.Server.Name &&
                                ipRelation.SecondVolume.Path == m.Source.Path &&
                                ipRelation.SecondVolume.Server.Name == m.Source.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.FirstConnection.IPAddress.ToString());
                            }
                            else if (ipRelation.SecondVolume.Path == relation.FirstVolume.Path &&
                                ipRelation.SecondVolume.Server.Name == relation.FirstVolume.Server.Name &&
                                ipRelation.FirstVolume.Path == m.Source.Path &&
                                ipRelation.FirstVolume.Server.Name == m.Source.Server.Name)
                            {
                                SetupIPSharedSystems(ipRelation.SecondConnection.IPAddress.ToString());
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed in JobOverviewReport.TargetSharedIPConverter", ex);
            }
            // As in the other two converters: the list when it has entries, and an empty string
            // otherwise, including after a failure that added nothing.
            if (targetSharedIP == null || targetSharedIP.Count == 0)
            {
                return "";
            }
            else
            {
                return targetSharedIP;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        void SetupIPSharedSystems(string ipAddr)
        {
            if (!targetSharedIP.Contains(ipAddr))
            {
                targetSharedIP.Add(ipAddr);
            }
        }
    }
}
