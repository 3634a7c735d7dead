using System;
using System.IO;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DorneVik.Tests
{
    /// <summary>Points the engine stand-in at a fresh state file of the test's own.</summary>
    internal static class Engine
    {
        public static string Use(string xml)
        {
            string path = Path.Combine(Path.GetTempPath(), "dornevik-test-" + Guid.NewGuid() + ".xml");
            File.WriteAllText(path, xml);
            Environment.SetEnvironmentVariable("DORNEVIK_ENGINE_STATE", path);
            return path;
        }

        /// <summary>The sample state the engine seeds itself with.</summary>
        public static string UseSample()
        {
            return Use(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-state.xml")));
        }

        public static ClientLibrarySDRService Service()
        {
            return new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory());
        }
    }
}
