/*
 * Produces a one-shot console health report for the replication mirrors whose source is the local
 * host. Main first configures log4net from an XML file beside the executable, then builds a
 * service client and hands it to a StatusParser. The parser collects the state for "Localhost",
 * and _displayHealth prints it. The report starts with a paging-file warning read from the Windows
 * registry and any local configuration errors. Fixed sections follow, each with a "none detected"
 * line when empty. An exception while gathering or printing is logged and echoed, and the process
 * exits with code -1.
 */
using System;
using System.IO;
using System.Reflection;
using StatusParser;
using Microsoft.Win32;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;

using log4net;
using log4net.Config;

namespace DKHealthCheck
{
    class DKHealthCheck
    {
        private static void _initLogging()
        {

            string exePath = Assembly.GetExecutingAssembly().Location;
            // The folder of the executable, whichever separator the platform's paths use.
            exePath = Path.GetDirectoryName(exePath);
            // ConfigureAndWatch also reloads the logging setup when the XML file changes while the
            // program runs. The backslash in the path ties the file name to Windows paths.
            log4net.Config.XmlConfigurator.ConfigureAndWatch(new FileInfo(exePath + "\\DKHealthCheck.log4net.Config.xml"));

        }

        private static SDRService _initDKClient()
        {
            return new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory());
        }

        private static void _displayHealth(MirrorStateData data)
        {
            // GetValue returns null when the key or value is absent, and the null check below
            // handles that. The cast expects a multi-string value and throws on any other registry
            // type.
            string[] registryData = (string[])Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Session Manager\Memory Management", "PagingFiles", null);
            // Only the first entry is examined, and the comparison is exact and case-sensitive.
            // The "?:" drive wildcard is treated as automatic paging-file management, as the
            // message below reports.
            if (registryData !=null && registryData.Length > 0 && registryData[0].Equals("?:\\pagefile.sys") )
            {                
                Console.WriteLine("############################");
                Console.WriteLine("#####   Paging File    #####");
                Console.WriteLine("############################\n");

                Console.WriteLine("Automatic management of PageFiles is turned ON. " +
                           "Virtual Memory settings on this computer are configured to automatically manage paging files for all drives. " +
                           "This setting can result in page files appearing unexpectedly on any volume, which interferes with DataKeeper's ability to mirror that volume. " +
                           "Please disable the automatic management of PageFiles and place the PageFiles on a non-DataKeeper volume.\n\n" +
                           "Go to Control Panel -> System -> Advanced system settings -> Advanced -> Performance(Settings) -> Advanced -> Change... -> " +
                           "Uncheck the box for Automatic manage paging file size for all drives.");
                Console.WriteLine("----------------------------\n");

            }

            // Unlike the sections after it, this header is printed only when there is something to
            // list. The list is created by parseJobsForStates, so it is not null here.
            if (data.local_config_errors.Count > 0)
            {
                Console.WriteLine("############################");
                Console.WriteLine("###  Local config Errors ###");
                Console.WriteLine("############################");

                foreach (string error in data.local_config_errors)
                {
                    Console.WriteLine(error);
                }
                Console.WriteLine("----------------------------\n");
            }

            Console.WriteLine("############################");
            Console.WriteLine("#####   Split Brains   #####");
            Console.WriteLine("############################\n");

            // The indexer does not throw for any ErrorType from SplitBrain to MissingMirror,
            // because the MirrorStateData constructor creates an empty list for each of them.
            if (data.errors[ErrorType.SplitBrain].Count > 0)
            {
                foreach (Pair p in data.errors[ErrorType.SplitBrain])
                {
                    // Automatic resolution is reported only when both jobs of the pair are
                    // protected. A pair with one protected side falls to the manual message.
                    if (p.Left.isWSFCProtected && p.Right.isWSFCProtected)
                    {
                        Console.WriteLine("{0}", "The following mirror is under WSFC protection, and will be resolved automatically:");
                    }
                    else 
                    {
                        Console.WriteLine("{0}", "The following mirror must be handled manually, check DataKeeper GUI:");
                    }

                    Console.WriteLine("{0}", p.ToLogFriendlyString());
                    
                }
            }
            else
            {
                Console.WriteLine("No Split Brains detected.");
            }
            Console.WriteLine("----------------------------\n");

            Console.WriteLine("############################");
            Console.WriteLine("##### Dangling Sources #####");
            Console.WriteLine("############################\n");

            if (data.errors[ErrorType.DanglingSource].Count > 0)
            {
                foreach (Pair p in data.errors[ErrorType.DanglingSource])
                {
                    Console.WriteLine("{0}", p.ToLogFriendlyString());
                }
            }
            else
            {
                Console.WriteLine("No Dangling Sources detected.");
            }
            Console.WriteLine("----------------------------\n");



            Console.WriteLine("############################");
            Console.WriteLine("##### Dangling Targets #####");
            Console.WriteLine("############################\n");

            if (data.errors[ErrorType.DanglingTarget].Count > 0)
            {
                foreach (Pair p in data.errors[ErrorType.DanglingTarget])
                {
                    Console.WriteLine("{0}", p.ToLogFriendlyString());
                }
            }
            else
            {
                Console.WriteLine("No Dangling Targets detected.");
            }
            Console.WriteLine("----------------------------\n");



            Console.WriteLine("############################");
            Console.WriteLine("##### Missing  Mirrors #####");
            Console.WriteLine("############################\n");

            if (data.errors[ErrorType.MissingMirror].Count > 0)
            {
                foreach (Pair p in data.errors[ErrorType.MissingMirror])
                {
                    Console.WriteLine("{0}", p.ToLogFriendlyString());
                }
            }
            else
            {
                Console.WriteLine("No Missing Mirrors detected.");
            }
            Console.WriteLine("----------------------------\n");


            Console.WriteLine("############################");
            Console.WriteLine("##### Missing  Volumes #####");
            Console.WriteLine("############################\n");

            // Endpoints come from both the source and the first target of every job, with no
            // duplicate removal. The same volume can therefore be listed more than once.
            if (data.missing_volumes.Count > 0)
            {
                foreach (Endpoint ep in data.missing_volumes)
                {
                    Console.WriteLine("{0}", ep.ToLogFriendlyString());
                }
            }
            else
            {
                Console.WriteLine("No Missing Volumes detected.");
            }
            Console.WriteLine("----------------------------\n");

            Console.WriteLine("############################");
            Console.WriteLine("#####  Comm. Failures  #####");
            Console.WriteLine("############################\n");

            if (data.down_servers.Count > 0)
            {
                foreach (String s in data.down_servers)
                {
                    Console.WriteLine("{0}", s);
                }
            }
            else
            {
                Console.WriteLine("No Communication Failures detected.");
            }
            Console.WriteLine("----------------------------\n");
        }

        /// <summary>
        /// This logger is shared with StatusParser through its constructor, so both write to the
        /// same configured appenders.
        /// </summary>
        private static readonly log4net.ILog log = LogManager.GetLogger(typeof(DKHealthCheck));
        static void Main(string[] args)
        {
            // Logging is set up before the first message, so the startup line reaches the
            // configured appenders.
            _initLogging();
            log.InfoFormat("Starting DKHealthCheck");

            // The client and parser are created outside the try block, so an exception from them
            // is not caught by the handler below.
            StatusParser.StatusParser sp = new StatusParser.StatusParser(_initDKClient(),log);
            
            try
            {
                Console.WriteLine("Gathering Mirror Data. Please wait...\n");
                // The host string must match each job's SourceMachine exactly, because the parser
                // filters with an ordinal string comparison.
                _displayHealth( sp.parseJobsForStates("Localhost") );
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error parsing or displaying mirror state data: {0}", e);
                Console.WriteLine("Error: {0}\n", e);
                // Exiting here skips the completion log line and the "Done." output.
                Environment.Exit(-1);
            }

            log.InfoFormat("DKHealthCheck complete.");
            Console.WriteLine("Done.\n");

        }
    }
}
