/*
 * Holds the log file name and the list of configured sites.
 */
using System.Collections.Generic;

namespace RalveZo.Models
{
    public class AppConfig
    {
        public string LogFileName { get; set; }
        public List<Site> SiteList { get; set; }
    }
}
