/*
 * Loads and saves the application settings, an AppConfig, as encrypted JSON in a single file, and
 * turns a Site into a list of named, typed Configuration entries. GetConfigurationFileLocation
 * picks the file path. Load reads the file, decrypts it with the Decrypt extension from
 * EncryptionHelper and deserializes it; Save does the reverse: serialize, encrypt, write. Load
 * swallows errors and returns null, while Save prints them and rethrows. DefaultSite supplies
 * starting values for a new site.
 */
using System;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using System.Configuration;
using System.Collections.Generic;
using RalveZo.Models;

namespace RalveZo.Utils
{
    /// <summary>
    /// Save calls this only after the encrypted file has been written.
    /// </summary>
    public delegate void ConfigSaveSuccessful();

    public static class ConfigurationHelper
    {
        #region GetConfigurations
        /// <summary>
        /// Entry names used by ToConfigurations; each one matches the name of the Site property it
        /// carries.
        /// </summary>
        private const string SiteName = "SiteName";
        private const string SiteKey = "SiteKey";
        private const string SiteCode = "SiteCode";
        private const string SiteUsername = "SiteUsername";
        private const string SitePassword = "SitePassword";
        private const string LeaveUnitName = "LeaveUnitName";
        private const string ConvertTrailingQ_Z = "ConvertTrailingQ_Z";
        private const string DontUseUnitNameForFirstNameWhenMissing = "DontUseUnitNameForFirstNameWhenMissing";
        private const string SuspendUserOnlyAfterAllUnitsSuspended = "SuspendUserOnlyAfterAllUnitsSuspended";
        private const string AllowMultipleCodesOnUnit = "AllowMultipleCodesOnUnit";
        private const string EnableAddingUnits = "EnableAddingUnits";
        private const string EasyCodeOption = "EasyCodeOption";
        private const string FileFormatType = "FileFormatType";
        private const string PMSDataFilePath = "PMSDataFilePath";
        /// <summary>
        /// Builds a new Site on every access, each with a fresh SiteGuid, so callers never share
        /// one instance; FileFormatType is not set and stays null.
        /// </summary>
        public static Site DefaultSite => new Site
        {
            SiteGuid = Guid.NewGuid(),
            SiteName = "",
            SiteKey = "",
            SiteCode = "",
            SiteUsername = "",
            SitePassword = "",
            LeaveUnitName = true,
            ConvertTrailingQ_Z = false,
            DontUseUnitNameForFirstNameWhenMissing = false,
            SuspendUserOnlyAfterAllUnitsSuspended = true,
            AllowMultipleCodesOnUnit = false,
            EnableAddingUnits = true,
            EasyCodeOption = "AllEnabled",
            PMSDataFilePath = "C:/PTI/pti.dat",
        };
        #endregion

        #region Configuration Files

        private const string UserPath = @"C:\PTI";

        private const string CONFIG_FILE_NAME = "SLCloudBridgeAppSettings.config";


        public static string GetConfigurationFileLocation()
        {
            // The ConfigFilePath app setting overrides the folder; when it is absent UserPath is
            // used, and the fixed file name is appended in both cases.
            var configFilePath = ConfigurationManager.AppSettings["ConfigFilePath"] ?? UserPath;
            return Path.Combine(configFilePath, CONFIG_FILE_NAME);
        }

        public static AppConfig Load()
        {
            try
            {
                string appConfigFile = GetConfigurationFileLocation();
                // A missing file is not an error: the method falls through and returns null, as it
                // also does for an empty file.
                if (appConfigFile != null && File.Exists(appConfigFile))
                {
                    string configText = File.ReadAllText(appConfigFile, Encoding.UTF8);
                    if (!string.IsNullOrEmpty(configText))
                    {
                        // Decryption must come before deserializing because Save writes the JSON
                        // encrypted and Base64 encoded; text that fails to decrypt or parse
                        // throws, is caught below and yields null.
                        string decodedConfigText = configText.Decrypt();
                        return JsonConvert.DeserializeObject<AppConfig>(decodedConfigText);
                    }
                }
            } catch (Exception e)
            {
                Console.WriteLine(e);
            }
            // Callers get null for a missing, empty or unreadable file and must handle it.
            return null;
        }

        public static void Save(AppConfig appConfig, ConfigSaveSuccessful callback)
        {
            try
            {
                string appConfigText = JsonConvert.SerializeObject(appConfig);
                string encodedConfigText = appConfigText.Encrypt();
                string appConfigFile = GetConfigurationFileLocation();
                // The folder is created only when the file does not exist yet; CreateDirectory
                // does nothing if the folder is already there.
                if (appConfigFile != null && !File.Exists(appConfigFile))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(appConfigFile));
                }
                // Replaces any existing file in full.
                File.WriteAllText(appConfigFile, encodedConfigText, Encoding.UTF8);
                // The callback runs only after a successful write; on any exception it is skipped,
                // and the exception is printed and rethrown.
                callback?.Invoke();
            } catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }

        #endregion



        /// <summary>
        /// Maps 14 Site properties, in a fixed order, to entries that hold the property name, its
        /// current value and the CellType used to edit it; SiteGuid is left out, SitePassword gets
        /// the Password type and FileFormatType the ComboBox type.
        /// </summary>
        public static List<Configuration> ToConfigurations(this Site site)
        {
            return new List<Configuration>
            {
                new Configuration {Name = SiteName, Value = site.SiteName, CellType = CellType.Text },
                new Configuration {Name = SiteKey, Value = site.SiteKey, CellType = CellType.Text },
                new Configuration {Name = SiteCode, Value = site.SiteCode, CellType = CellType.Text },
                new Configuration {Name = SiteUsername, Value = site.SiteUsername, CellType = CellType.Text },
                new Configuration {Name = SitePassword, Value = site.SitePassword, CellType = CellType.Password },
                new Configuration {Name = LeaveUnitName, Value = site.LeaveUnitName, CellType = CellType.YesNo },
                new Configuration {Name = ConvertTrailingQ_Z, Value = site.ConvertTrailingQ_Z, CellType = CellType.YesNo },
                new Configuration {Name = DontUseUnitNameForFirstNameWhenMissing, Value = site.DontUseUnitNameForFirstNameWhenMissing, CellType = CellType.YesNo },
                new Configuration {Name = SuspendUserOnlyAfterAllUnitsSuspended, Value = site.SuspendUserOnlyAfterAllUnitsSuspended, CellType = CellType.YesNo },
                new Configuration {Name = AllowMultipleCodesOnUnit, Value = site.AllowMultipleCodesOnUnit, CellType = CellType.YesNo },
                new Configuration {Name = EnableAddingUnits, Value = site.EnableAddingUnits, CellType = CellType.YesNo },
                new Configuration {Name = EasyCodeOption, Value = site.EasyCodeOption, CellType = CellType.Text },
                new Configuration {Name = FileFormatType, Value = site.FileFormatType, CellType = CellType.ComboBox },
                new Configuration {Name = PMSDataFilePath, Value = site.PMSDataFilePath, CellType = CellType.Text },
            };
        }
    }
}
