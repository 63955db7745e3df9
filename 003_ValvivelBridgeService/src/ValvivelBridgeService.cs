/*
 * Runs as a Windows service, or as a console program when started interactively. It hosts a WCF
 * service, loads the site configuration into a status list and a processor list, starts the
 * processors, and sends log lines and status changes to a connected client callback. The loader
 * receives UpdateAppStatusSiteList and LogWrite as delegates along with both lists. When the WCF
 * service reports a configuration change, the reload runs at once if every site is Idle. Otherwise
 * a flag defers it until a PROCESS_COMPLETE message reaches LogWrite while all sites are Idle.
 * Reloads and status updates take the same static lock, so a status update cannot touch a list
 * that is being rebuilt.
 */
using ValvivelBridgeServiceBusiness.BLL;
using ValvivelBridgeWcfService;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.ServiceProcess;
using System.Threading;

namespace ValvivelBridgeService
{
    public class ValvivelBridgeService : ServiceBase
    {
        /// <summary>
        /// Set through ref by FileParser.LoadAppConfig. Until then, or while it is empty,
        /// WriteToFile writes only to the console.
        /// </summary>
        private string LogFileName;
        private ServiceHost host;

        /// <summary>
        /// A site's position in this list is the Index used by UpdateAppStatusSiteList and sent to
        /// the client with each single-site update.
        /// </summary>
        public readonly List<clsAppStatusSite> AppStatusSiteList = new List<clsAppStatusSite>();
        private readonly List<SitePMSDataProcessor> SiteProcessorList = new List<SitePMSDataProcessor>();

        private bool _IsAppConfigChanged;
        private readonly object AppConfigChangedLocker = new object();
        /// <summary>
        /// Every read and write of the deferred-reload flag goes through AppConfigChangedLocker.
        /// </summary>
        private bool IsAppConfigChanged
        {
            get
            {
                lock (AppConfigChangedLocker)
                {
                    return _IsAppConfigChanged;
                }
            }
            set
            {
                lock (AppConfigChangedLocker)
                {
                    _IsAppConfigChanged = value;
                }
            }
        }

        // A site is busy while its state is anything but "Idle"; a settings reload waits for none to be.
        private bool IsProcessorRunning => AppStatusSiteList.Any(s => !string.Equals(s.State, "Idle"));

        public ValvivelBridgeService()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The host is opened before the configuration is loaded, so a change notification could
        /// arrive while startup is still loading.
        /// </summary>
        protected override void OnStart(string[] args)
        {
            // start wcf service
            ValvivelBridgeWcfService.ValvivelBridgeWcfService service = new ValvivelBridgeWcfService.ValvivelBridgeWcfService();


            service.NotifyAppConfigChange += AppConfigChanged;
            // Because the host is given an instance rather than a type, this one object serves
            // every call.
            host = new ServiceHost(service);
            // Mono's ServiceHost takes only ServiceBehavior from the service's attributes; the
            // others, such as GlobalErrorHandlerBehavior, are added here as .NET adds them.
            foreach (IServiceBehavior behavior in service.GetType().GetCustomAttributes(typeof(IServiceBehavior), true))
            {
                // Behaviors is keyed by type, and adding a second behavior of a type already
                // present throws, so the type is checked first.
                if (!host.Description.Behaviors.Contains(behavior.GetType())) host.Description.Behaviors.Add(behavior);
            }

            host?.Open();
            Console.WriteLine("Wcf Service started at: " + DateTime.Now);

            LoadAppConfiguration();
            // Clearing the flag here drops any deferred reload that was flagged during the initial
            // load.
            IsAppConfigChanged = false;
        }

        private void AppConfigChanged(object sender)
        {
            if (IsProcessorRunning)
            {
                // A site is busy: LogWrite reloads at a later PROCESS_COMPLETE.
                IsAppConfigChanged = true;
                return;
            }

            // Waits one second, then rereads the settings on the calling thread.
            Thread.Sleep(1000);
            LoadAppConfiguration();

            // update UI
            UpdateUI();
        }

        /// <summary>
        /// Pushes a full snapshot of the status list to the client. If the callback throws, the
        /// exception is swallowed so that a failing client cannot interrupt a reload.
        /// </summary>
        private void UpdateUI()
        {
            try
            {
                LogWrite("**I**", "UpdateUI");
                if (ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback != null)
                {
                    ValvivelBridgeWcfService.AppStatusSite[] TSites = AppStatusSiteList.Select(s => new ValvivelBridgeWcfService.AppStatusSite()
                    {
                        SiteName = s.SiteName,
                        SiteCode = s.SiteCode,
                        State = s.State,
                        RecordCount = s.RecordCount,
                        ErrorCount = s.ErrorCount,
                        LastProcessTime = s.LastProcessTime
                    }).ToArray();

                    ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback.SetStatusSites(TSites);
                }
            }
            catch (Exception ex)
            {

            }
        }

        protected override void OnStop()
        {
            host?.Close();
        }

        // internal method for testing only.
        internal void TestStartupAndStop(string[] args)
        {
            this.OnStart(args);
            Console.ReadLine();
            this.OnStop();
        }

        public void LogWrite(string TypeStr, string logstr, bool logToFileOnly = false)
        {
            // Messages containing PROCESS_COMPLETE are never written to the file or forwarded to
            // the client. They only serve as a chance to apply a deferred reload.
            if (logstr.Contains("PROCESS_COMPLETE"))
            {
                // The reload waits until every site is "Idle", so no site's run is cancelled.
                // The flag is cleared before reloading so the reload is applied only once.
                if (IsAppConfigChanged)
                {
                    // If a site is still busy, the flag stays set, and a later PROCESS_COMPLETE
                    // tries again.
                    if (!IsProcessorRunning)
                    {
                        IsAppConfigChanged = false;
                        Thread.Sleep(1000);
                        LoadAppConfiguration();
                        // update UI
                        UpdateUI();
                    }
                }
            }
            else
            {
                // The line is a UTC timestamp, the type and the text joined by commas. For
                // example, type "**I**" with text "UpdateUI" gives the timestamp followed by
                // ",**I**,UpdateUI".
                string str = string.Concat(DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss"), ",", TypeStr, ",", logstr);
                WriteToFile(str);

                // When logToFileOnly is true, the line reaches only the console and the file.
                // Exceptions from the client are ignored.
                if (!logToFileOnly && ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback != null)
                {
                    try
                    {
                        ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback.LogWrite(TypeStr, logstr);
                    }
                    catch (Exception ex)
                    {

                    }
                }
            }
        }

        /// <summary>
        /// Static, so it is shared across instances. LoadAppConfiguration also takes it while
        /// rebuilding the lists.
        /// </summary>
        static readonly object AppStatusSiteListLocker = new object();
        /// <summary>
        /// Sets one property of one site by name through reflection. An index outside the list, or
        /// a property name that clclsAppStatusSite lacks, does nothing. With Increment on an int
        /// property, NewValue is ignored and replaced by the old value plus one, so an ErrorCount
        /// of 4 becomes 5. On any other type, NewValue is used as given.
        /// </summary>
        public void UpdateAppStatusSiteList(int Index, string PropertyName, object NewValue, bool Increment = false)
        {
            lock (AppStatusSiteListLocker)
            {
                if ((Index >= 0 && Index < AppStatusSiteList.Count))
                {
                    clsAppStatusSite Site = AppStatusSiteList[Index];
                    PropertyInfo pi = typeof(clsAppStatusSite).GetProperty(PropertyName);
                    if (pi != null)
                    {
                        object oldV = pi.GetValue(Site);
                        if (Increment && pi.PropertyType == typeof(int))
                        {
                            NewValue = Convert.ToInt32(oldV) + 1;
                        }

                        try
                        {
                            // If NewValue does not fit the property's type, SetValue throws. The
                            // catch below then leaves the site unchanged and sends nothing.
                            pi.SetValue(Site, NewValue);
                            if (ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback != null)
                            {
                                // Until the client has a status list, the whole list, this change
                                // included, is sent.
                                if (ValvivelBridgeWcfService.ValvivelBridgeWcfService.StatusListNotInitiated)
                                {
                                    ValvivelBridgeWcfService.AppStatusSite[] TSites = AppStatusSiteList.Select(s => new ValvivelBridgeWcfService.AppStatusSite()
                                    {
                                        SiteName = s.SiteName,
                                        SiteCode = s.SiteCode,
                                        State = s.State,
                                        RecordCount = s.RecordCount,
                                        ErrorCount = s.ErrorCount,
                                        LastProcessTime = s.LastProcessTime
                                    }).ToArray();
                                    ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback.SetStatusSites(TSites);
                                }
                                else
                                {
                                    // The value is pushed only when it differs.
                                    if (!object.Equals(oldV, NewValue))
                                    {
                                        // An increment always differs from the old value, so it is
                                        // always sent.
                                        ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback.UpdateStatusSite(Index, PropertyName, NewValue, Increment);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {

                        }
                    }
                }
            }
        }

        private void LoadAppConfiguration()
        {
            // Logged before the lock is taken, so this line still reaches the file and the client
            // while the lists are being rebuilt.
            LogWrite("**I**", "Service Load App Configuration");

            // The lists are changed under the lock that processors take to update a site.
            lock (AppStatusSiteListLocker)
            {
                // cancel current tasks
                SiteProcessorList.ForEach(sp => sp.CancelTask = true);

                // Both lists are emptied before loading, so the loader starts from scratch each
                // time. Old processors are only flagged to cancel, not awaited.
                AppStatusSiteList.Clear();
                SiteProcessorList.Clear();
                // Fills both lists and may set LogFileName. The two delegates let processors
                // report status and log lines back to this service.
                FileParser.LoadAppConfig(ref LogFileName, AppStatusSiteList, SiteProcessorList, UpdateAppStatusSiteList, LogWrite);

                // start restarted/new tasks
                if (AppStatusSiteList.Count > 0)
                {
                    // Processors are started only if at least one status entry was loaded.
                    SiteProcessorList.ForEach(sp => sp.StartTask());
                }
            }
        }

        private void WriteToFile(Object item)
        {
            Console.WriteLine(item);

            if (!string.IsNullOrEmpty(LogFileName))
            {
                try
                {
                    // Opens the file in append mode for each line and closes it after writing, so
                    // no handle is kept between calls.
                    using (StreamWriter file = new StreamWriter(LogFileName, true))
                    {
                        file.WriteLine(item);
                    }
                }
                catch (Exception ex)
                {
                    // supress exceptions while writing the logs
                }
            }
        }

        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.ServiceName = "Service1";
        }
    }
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // When run interactively, the program calls OnStart, waits for a line from the console
            // and then calls OnStop.
            if (Environment.UserInteractive)
            {
                ValvivelBridgeService service1 = new ValvivelBridgeService();
                service1.TestStartupAndStop(args);
            }
            else
            {
                ServiceBase[] ServicesToRun;
                ServicesToRun = new ServiceBase[]
                {
                    new ValvivelBridgeService()
                };
                // Blocks until the service control manager stops the service.
                ServiceBase.Run(ServicesToRun);
            }
        }
    }
}
