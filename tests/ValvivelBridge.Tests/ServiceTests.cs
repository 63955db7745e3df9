/*
 * Runs the Windows service object in-process, calling its protected OnStart and OnStop by
 * reflection as the service host would. Calls the service makes to the API address reach a local
 * CloudApiServer. The private fields host and SiteProcessorList are read by reflection, to check
 * the WCF host and the per-site processors. The nested Window acts as a duplex client and records
 * the log lines, status lists and updates it is sent. Work done on other threads is awaited by
 * polling. Dispose cancels the processors, stops the service if its host opened, stops the API
 * server and clears the static callback.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceModel;
using System.ServiceModel.Dispatcher;
using System.ServiceProcess;
using System.Threading;
using CloudApi;
using ValvivelBridgeServiceBusiness.BLL;
using ValvivelBridgeWcfService;
using Xunit;

namespace ValvivelBridge.Tests
{
    /// <summary>The service's jobs, through OnStart and OnStop as the service host calls them.</summary>
    public class ServiceTests : IDisposable
    {
        /// <summary>
        /// The port comes from the APISiteURL app setting, the address the service calls.
        /// </summary>
        private readonly CloudApiServer api = new CloudApiServer(new Uri(System.Configuration.ConfigurationManager.AppSettings["APISiteURL"]).Port);
        private readonly ValvivelBridgeService.ValvivelBridgeService service = new ValvivelBridgeService.ValvivelBridgeService();
        private readonly Window window = new Window();

        /// <summary>A duplex client of the service, as the window is.</summary>
        private class Window : IValvivelBridgeWcfServiceCallback
        {
            /// <summary>
            /// Connect sets this field, and SetStatusSites uses it to reply.
            /// </summary>
            public IValvivelBridgeWcfService Service;
            public readonly List<string> Log = new List<string>();
            public readonly List<AppStatusSite[]> StatusLists = new List<AppStatusSite[]>();
            public readonly List<string> Updates = new List<string>();

            public void LogWrite(string Type, string Message)
            {
                // Callbacks arrive on WCF threads while the test thread polls these lists, so each
                // add is locked.
                lock (Log) Log.Add(Type + "," + Message);
            }

            public void SetStatusSites(AppStatusSite[] appStatusSites)
            {
                lock (StatusLists) StatusLists.Add(appStatusSites);
                // Replies to each status list with StatusListInitiated on the same channel, while
                // still inside the callback.
                Service.StatusListInitiated();
            }

            public void UpdateStatusSite(int Index, string PropertyName, object ItemValue, bool Increment)
            {
                // DateTime values are recorded as "date", so tests can match them without knowing
                // the time, e.g. "0,LastProcessTime,date,False". Each entry reads index, property,
                // value, increment.
                lock (Updates) Updates.Add($"{Index},{PropertyName},{(ItemValue is DateTime ? "date" : ItemValue)},{Increment}");
            }
        }

        public ServiceTests()
        {
            TestSettings.Clear();
            api.Start();
        }

        public void Dispose()
        {
            // CancelTask is set on each processor first. OnStop runs only if the host reached
            // Opened.
            Processors.ForEach(p => p.CancelTask = true);
            if (Host.State == CommunicationState.Opened) Call("OnStop");
            api.Stop();
            // Callback is static on the WCF service class; clearing it keeps the next test from
            // starting with this test's client.
            ValvivelBridgeWcfService.ValvivelBridgeWcfService.Callback = null;
        }

        /// <summary>
        /// Reads a private instance field of the service by name. If the field is renamed, GetField
        /// returns null and GetValue throws.
        /// </summary>
        private T Field<T>(string name) => (T)typeof(ValvivelBridgeService.ValvivelBridgeService).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(service);
        private ServiceHost Host => Field<ServiceHost>("host");
        private List<SitePMSDataProcessor> Processors => Field<List<SitePMSDataProcessor>>("SiteProcessorList");

        private void Call(string name, params object[] args)
        {
            // WCF under Mono runs its listener through the caller's synchronization context; the
            // service host has none, and the test runner's would hold the host's Close forever.
            SynchronizationContext.SetSynchronizationContext(null);
            // OnStart and OnStop are protected members of ServiceBase. Invoking them through
            // reflection still dispatches to the service's overrides, and any exception they throw
            // comes back wrapped in TargetInvocationException.
            typeof(ServiceBase).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(service, args);
        }

        private void Connect()
        {
            // The InstanceContext wraps window, so the service's callbacks reach it. The address
            // is the host's first endpoint, and the binding has no security.
            var factory = new DuplexChannelFactory<IValvivelBridgeWcfService>(new InstanceContext(window), new NetTcpBinding(SecurityMode.None), Host.Description.Endpoints[0].Address);
            window.Service = factory.CreateChannel();
            // The first call on the new channel; tests then wait for a status list to come back
            // through the callback.
            window.Service.ProgressReport();
        }

        private static void WaitFor(Func<bool> condition, string what)
        {
            // Polls every 100 ms for up to 30 seconds, then fails the test with a message naming
            // what was awaited.
            var deadline = DateTime.Now.AddSeconds(30);
            while (!condition())
            {
                Assert.True(DateTime.Now < deadline, "waited in vain for " + what);
                Thread.Sleep(100);
            }
        }

        [Fact]
        public void Start_opens_the_host_with_the_error_handler_loads_the_settings_and_logs_to_the_log_file()
        {
            TestSettings.Save(TestSettings.Site("North"), TestSettings.Site("South"));

            Call("OnStart", new object[] { new string[0] });

            Assert.Equal(CommunicationState.Opened, Host.State);
            // Searches the error handlers of every channel dispatcher for one whose type is named
            // GlobalErrorHandler.
            Assert.Contains(Host.ChannelDispatchers.OfType<ChannelDispatcher>().SelectMany(d => d.ErrorHandlers), h => h.GetType().Name == "GlobalErrorHandler");
            Assert.Equal(new[] { "North", "South" }, service.AppStatusSiteList.Select(s => s.SiteName));
            Assert.Equal(2, Processors.Count);
            // TestSettings.Save names the log file bridge.log, and the service writes it into the
            // settings folder.
            Assert.Contains("Application Configuration Loaded Successfully", File.ReadAllText(Path.Combine(TestSettings.Folder, "bridge.log")));
        }

        [Fact]
        public void A_connected_window_gets_the_log_the_status_list_and_each_change_while_a_file_is_processed()
        {
            TestSettings.Save(TestSettings.Site("North"));
            Call("OnStart", new object[] { new string[0] });
            Connect();
            WaitFor(() => window.StatusLists.Count > 0, "the status list");

            // Two records that differ only in the unit, A101 and A102. Writing them to the site's
            // PMSDataFilePath makes the processor pick the file up.
            string line = " A101  1111      010000000000000Smith, John         5551234567\t0\t01";
            File.WriteAllLines(Processors[0].PMSDataFilePath, new[] { line, line.Replace("A101", "A102") });
            // Waits for both the return to Idle and the error count, so every update of the run
            // has arrived before the asserts.
            WaitFor(() => window.Updates.Contains("0,State,Idle,False") && window.Updates.Contains("0,ErrorCount,2,True"), "the file's status changes");

            Assert.Equal("North", window.StatusLists[0].Single().SiteName);
            Assert.Contains("0,State,Processing 2 of 2 Records,False", window.Updates);
            Assert.Contains("0,LastProcessTime,date,False", window.Updates);
            // Increment True means the count was raised by 2, one for each record, and the error
            // count likewise.
            Assert.Contains("0,RecordCount,2,True", window.Updates);
            Assert.Contains(window.Log, l => l.Contains("Unit Name A102 not found"));
        }

        [Fact]
        public void With_no_window_connected_the_service_keeps_each_status_change_of_a_site()
        {
            TestSettings.Save(TestSettings.Site("North"));
            Call("OnStart", new object[] { new string[0] });

            string line = " A101  1111      010000000000000Smith, John         5551234567\t0\t01";
            File.WriteAllLines(Processors[0].PMSDataFilePath, new[] { line, line.Replace("A101", "A102") });
            // With no client connected, the changes land in the service's own AppStatusSiteList.
            WaitFor(() => service.AppStatusSiteList[0].RecordCount == 2 && service.AppStatusSiteList[0].State == "Idle", "the file's status changes");

            Assert.Equal(2, service.AppStatusSiteList[0].ErrorCount);
            Assert.NotEqual(default(DateTime), service.AppStatusSiteList[0].LastProcessTime);
        }

        [Fact]
        public void NotifyAppConfigChanged_while_a_site_is_busy_reloads_at_a_PROCESS_COMPLETE_once_every_site_is_idle()
        {
            TestSettings.Save(TestSettings.Site("North"));
            Call("OnStart", new object[] { new string[0] });
            // The processors are cancelled and given 1.5 s to stop, so only the calls below change
            // the site's state.
            Processors.ForEach(p => p.CancelTask = true);
            Thread.Sleep(1500);
            // A state other than Idle marks the site as busy.
            service.UpdateAppStatusSiteList(0, "State", "Processing 1 of 2 Records");

            TestSettings.Save(TestSettings.Site("North"), TestSettings.Site("South"));
            ((ValvivelBridgeWcfService.ValvivelBridgeWcfService)Host.SingletonInstance).NotifyAppConfigChanged();
            // While the site is busy, a PROCESS_COMPLETE line for site code 1001 must not reload:
            // the single processor remains.
            service.LogWrite("**I**", "1001,DoWorkTask,PROCESS_COMPLETE");
            Assert.Single(Processors);

            service.UpdateAppStatusSiteList(0, "State", "Idle");
            // With every site now Idle, the same line triggers the reload, and the new settings
            // give two processors.
            service.LogWrite("**I**", "1001,DoWorkTask,PROCESS_COMPLETE");
            Assert.Equal(2, Processors.Count);
        }

        [Fact]
        public void NotifyAppConfigChanged_reloads_the_settings_and_sends_the_new_status_list()
        {
            TestSettings.Save(TestSettings.Site("North"));
            Call("OnStart", new object[] { new string[0] });
            Connect();
            WaitFor(() => window.StatusLists.Count > 0, "the status list");
            var oldProcessor = Processors.Single();

            TestSettings.Save(TestSettings.Site("North"), TestSettings.Site("South"));
            window.Service.NotifyAppConfigChanged();

            WaitFor(() => window.StatusLists.Last().Length == 2, "the new status list");
            // The reload cancels the processor it replaces.
            Assert.True(oldProcessor.CancelTask);
            Assert.Equal(2, Processors.Count);
        }

        [Fact]
        public void Stop_closes_the_host()
        {
            TestSettings.Save(TestSettings.Site("North"));
            Call("OnStart", new object[] { new string[0] });
            // Mono's host, closed before its listener has begun to accept, waits out the close timeout.
            Thread.Sleep(500);

            Call("OnStop");

            Assert.Equal(CommunicationState.Closed, Host.State);
        }
    }
}
