/*
 * Defines the per-site settings record kept in AppConfig.SiteList, and the CellType kinds that
 * ConfigurationHelper.ToConfigurations gives each setting when it turns a Site into editable
 * entries.
 */
using System;

namespace RalveZo.Models
{
    public class Site{
        /// <summary>
        /// Identifies a site; ConfigurationHelper.DefaultSite gives every new site a fresh value.
        /// </summary>
        public Guid SiteGuid { get; set; }
        public string SiteName { get; set; }
        public string SiteKey { get; set; }
        public string SiteCode { get; set; }
        public string SiteUsername { get; set; }
        public string SitePassword { get; set; }
        public bool LeaveUnitName { get; set; }
        public bool ConvertTrailingQ_Z { get; set; }
        public bool DontUseUnitNameForFirstNameWhenMissing { get; set; }
        public bool SuspendUserOnlyAfterAllUnitsSuspended { get; set; }
        public bool AllowMultipleCodesOnUnit { get; set; }
        public bool EnableAddingUnits { get; set; }
        public string EasyCodeOption { get; set; }
        public string FileFormatType { get; set; }
        public string PMSDataFilePath { get; set; }
    }
    /// <summary>
    /// ToConfigurations picks one of these for each Site setting, for example Password for
    /// SitePassword.
    /// </summary>
    public enum CellType
    {
        Text,
        YesNo,
        Action,
        Password,
        ComboBox
    }
}
