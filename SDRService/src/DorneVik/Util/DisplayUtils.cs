/*
 * Builds HTML fragments that show service, volume, mirror target and resync details as two-column
 * label/value tables, with every label taken from the Resources class. Each toHTML overload fills
 * its own StringBuilder, wraps its rows in a styled div and table, and returns the finished
 * string. The overloads nest: the volume overload can embed one target fragment per target, and
 * the target overload can embed a resync fragment. A single volume call can therefore produce
 * tables inside table cells three levels deep.
 */
using SDRServiceLibrary.Properties;
using System;
using System.Text;
using log4net;
using DorneVik.Model.DataReplication;

namespace DorneVik.Util
{
    /// <summary>
    /// Provide common view definitions for displaying info.
    /// </summary>
    public class DisplayUtils
    {

        /// <summary>
        /// Return a HTML fragment in which serviceInfo is displayed. 
        /// </summary>
        public static string toHTML(ServiceInfo serviceInfo)
        {
            // The builder is local to each call, so the static overloads share no state between
            // calls.
            StringBuilder result = new StringBuilder();

            result.Append("<div class=\"serviceInfoDiv\" style=\"margin-top: 25px\">\n");

            result.Append(" <table class=\"serviceInfoTable\" border=\"0\">\n");
            // Each row pairs a bold, right-aligned label with the value's default string
            // conversion. A null value becomes an empty cell, because string concatenation treats
            // null as empty.
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ServiceDescriptionLabel + ":</span></td><td>" + serviceInfo.ServiceDescription + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ServiceBuildTypeLabel + ":</span></td><td>" + serviceInfo.ServiceBuildType + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ServiceVersionLabel + ":</span></td><td>" + serviceInfo.ServiceVersion + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ServiceBuildNumberLabel + ":</span></td><td>" + serviceInfo.ServiceBuildNumber + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.DriverVersionLabel + ":</span></td><td>" + serviceInfo.DriverVersion + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.DriverBuildNumberLabel + ":</span></td><td>" + serviceInfo.DriverBuildNumber + "</td></tr>\n");

            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.QualifyingVolumesLabel + ":</span></td><td>");
            // All volumes go into one cell, each followed by a space; for example, "C:" and "D:"
            // give "C: D: ". An empty list leaves the cell blank, but a null list would throw
            // here.
            foreach (String volume in serviceInfo.QualifyingVolumes)
            {
                result.Append(volume);
                result.Append(' ');
            }
            result.Append("</td></tr>\n");

            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ServiceStartTimeLabel + ":</span></td><td>" + serviceInfo.ServiceStartTime + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.LastModifiedTimeLabel + ":</span></td><td>" + serviceInfo.LastModifiedTime + "</td></tr>\n");
            result.Append(" </table>\n");

            result.Append("</div>");

            return result.ToString();
        }

        /// <summary>
        /// Return a HTML fragment in which volumeInfo is displayed.  If includeTargetInfo is true,
        /// also include details of mirror targets.
        /// </summary>
        public static string toHTML(VolumeInfo volumeInfo, Boolean includeTargetInfo)
        {
            // This overload reuses the serviceInfoDiv and serviceInfoTable class names, so volume
            // fragments take the same styling as the service fragment.
            StringBuilder result = new StringBuilder();

            result.Append("<div class=\"serviceInfoDiv\" style=\"margin-top: 25px\">\n");

            result.Append(" <table class=\"serviceInfoTable\" border=\"0\">\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.VolumeRootLabel + ":</span></td><td>" + volumeInfo.VolumeRoot + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.LastModifiedTimeLabel + ":</span></td><td>" + volumeInfo.LastModified + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.MirrorRoleLabel + ":</span></td><td>" + volumeInfo.MirrorRole + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.VolumeLabelLabel + ":</span></td><td>" + volumeInfo.Label + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.FilesystemLabel + ":</span></td><td>" + volumeInfo.Filesystem + "</td></tr>\n");
            // Division binds tighter than +, so Size is divided before it is concatenated. If Size
            // is an integer type, each division truncates: 5,000,000 becomes 4,882 and then 4.
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.VolumeSizeLabel + ":</span></td><td>" + volumeInfo.Size / 1024 / 1024 + "</td></tr>\n");

            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.TargetCountLabel + ":</span></td><td>" + volumeInfo.TargetCount + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.AtrributesLabel + ":</span></td><td>" + volumeInfo.Attributes + "</td></tr>\n");

            // When includeTargetInfo is false, TargetList is never read, so no target rows appear
            // and a null list does no harm.
            if (includeTargetInfo)
            {
                foreach (TargetInfo targetInfo in volumeInfo.TargetList)
                {
                    // Targets are always rendered with includeResyncStatus set to true, so a
                    // volume shown with its targets also shows each target's resync table when one
                    // exists. Each nested fragment is a complete div placed inside this table's
                    // value cell.
                    result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.TargetInfoLabel + ":</span></td><td>" + toHTML(targetInfo, true) + "</td></tr>\n");
                }
            }
            result.Append(" </table>\n");

            result.Append("</div>");

            return result.ToString();
        }

        /// <summary>
        /// Return a HTML fragment in which targetInfo is displayed.  If includeResyncStatus is true,
        /// also include details of resync status.
        /// </summary>
        public static string toHTML(TargetInfo targetInfo, Boolean includeResyncStatus)
        {
            // Target fragments use their own targetInfoDiv and targetInfoTable classes, so nested
            // targets can be styled apart from the surrounding volume table.
            StringBuilder result = new StringBuilder();

            result.Append("<div class=\"targetInfoDiv\" style=\"margin-top: 25px\">\n");

            result.Append(" <table class=\"targetInfoTable\" border=\"0\">\n");
            // System and volume share one cell as "system[volume]"; for example, system "B" with
            // volume "E:" shows as "B[E:]".
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.TargetSystemLabel + ":</span></td><td>" + targetInfo.TargetSystem + "[" + targetInfo.TargetVolume + "]" + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.MirrorTypeLabel + ":</span></td><td>" + targetInfo.MirrorType + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.MirrorStateLabel + ":</span></td><td>" + targetInfo.MirrorState + "</td></tr>\n");
            // The null test is evaluated first, and the resync overload dereferences its argument
            // without checking it. This guard therefore ensures that overload is never given null,
            // whatever includeResyncStatus says.
            if (targetInfo.ResyncStatus != null && includeResyncStatus)
            {
                result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ResyncStatusLabel + ":</span></td><td>" + toHTML(targetInfo.ResyncStatus) + "</td></tr>\n");
            }

            result.Append(" </table>\n");

            result.Append("</div>");

            return result.ToString();
        }

        /// <summary>
        /// Return a HTML fragment in which resyncStatus is displayed.
        /// </summary>
        public static String toHTML(ResyncStatus resyncStatus)
        {
            // This overload ends the nesting chain and calls no other toHTML, so rendering always
            // stops after at most three levels.
            StringBuilder result = new StringBuilder();

            result.Append("<div class=\"resyncInfoDiv\" style=\"margin-top: 25px\">\n");

            result.Append(" <table class=\"resyncInfoTable\" border=\"0\">\n");
            // The two resync times are inserted with their default string conversion, so their
            // format follows whatever that conversion produces for their type.
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.LastResyncTimeLabel + ":</span></td><td>" + resyncStatus.LastResyncTime + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ResyncStartTimeLabel + ":</span></td><td>" + resyncStatus.ResyncStartTime + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.ResyncPhaseLabel + ":</span></td><td>" + resyncStatus.ResyncPhase + "</td></tr>\n");
            result.Append("  <tr><td align=\"right\"><span style=\"font-weight: bold\">" + Resources.DirtyBlocksLabel + ":</span></td><td>" + resyncStatus.DirtyBlocks + "</td></tr>\n");
            result.Append(" </table>\n");

            result.Append("</div>");

            return result.ToString();
        }

    }

}
