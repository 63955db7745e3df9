/*
 * Gives all tests one settings folder, named by the ConfigFilePath app setting and created on
 * first use. Clear empties it between tests, Site builds a site with fixed values, and Save writes
 * an AppConfig through ConfigurationHelper.Save.
 */
using System.Configuration;
using System.IO;
using System.Linq;
using RalveZo.Models;
using RalveZo.Utils;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ValvivelBridge.Tests
{
    /// <summary>The settings folder of App.config, and the settings file written as the window writes it.</summary>
    internal static class TestSettings
    {
        /// <summary>
        /// CreateDirectory also succeeds when the folder already exists.
        /// </summary>
        public static readonly string Folder = Directory.CreateDirectory(ConfigurationManager.AppSettings["ConfigFilePath"]).FullName;

        public static void Clear()
        {
            // Deletes files at the top level only.
            foreach (string file in Directory.GetFiles(Folder)) File.Delete(file);
        }

        /// <summary>
        /// Every site gets SiteCode 1001, the code the PROCESS_COMPLETE lines refer to, and a data
        /// file named after the site in the settings folder.
        /// </summary>
        public static Site Site(string name) => new Site
        {
            SiteName = name, SiteKey = "KEY1", SiteCode = "1001", SiteUsername = "admin", SitePassword = "secret",
            FileFormatType = "PTI.DAT", PMSDataFilePath = Path.Combine(Folder, name + ".dat"),
        };

        public static void Save(params Site[] sites)
        {
            // The log file name is relative, and the service logs into this folder.
            ConfigurationHelper.Save(new AppConfig { LogFileName = "bridge.log", SiteList = sites.ToList() }, null);
        }
    }
}
