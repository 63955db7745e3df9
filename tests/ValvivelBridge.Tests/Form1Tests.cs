/*
 * Drives a real Form1 window through its controls and its callback methods while no service is
 * running. The constructor empties the settings folder, shows the form and pumps messages, and
 * Dispose closes it, so each test gets a fresh window. The first test makes the callback calls
 * from a pool thread and then pumps, so anything they queued for the UI thread runs before the
 * grid and log are read. The second fills the site editor, saves, and then reads the saved file
 * back both through ConfigurationHelper and through FileParser.LoadAppConfig, the loader the
 * service uses.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using RalveZo;
using RalveZo.Utils;
using ValvivelBridgeServiceBusiness.BLL;
using ValvivelBridgeWcfService;
using Xunit;

namespace ValvivelBridge.Tests
{
    /// <summary>Form1 in a real window (under Xvfb), with no service running.</summary>
    public class Form1Tests : IDisposable
    {
        private readonly Form1 form = new Form1();

        public Form1Tests()
        {
            // Emptied before the form is shown, so it finds none of the files an earlier test
            // wrote.
            TestSettings.Clear();
            form.Show();
            Pump();
        }

        public void Dispose()
        {
            form.Dispose();
        }

        /// <summary>
        /// Searches nested controls too; Single throws if the name matches no control or more than
        /// one.
        /// </summary>
        private T Find<T>(string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        /// <summary>
        /// Twenty rounds of DoEvents with 10 ms sleeps, about 200 ms in all. This lets queued
        /// window messages and cross-thread calls run on the test thread, which owns the form.
        /// </summary>
        private static void Pump()
        {
            for (int i = 0; i < 20; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        [Fact]
        public void Callbacks_from_another_thread_fill_the_status_grid_update_its_cells_and_the_log()
        {
            // The calls run on a pool thread, not the thread that created the form. Wait returns
            // once they have returned, and the Pump after it lets whatever they queued take
            // effect.
            Task.Run(() =>
            {
                form.SetStatusSites(new[]
                {
                    new AppStatusSite { SiteCode = "1001", SiteName = "North", State = "Idle" },
                    new AppStatusSite { SiteCode = "1002", SiteName = "South", State = "Idle" },
                });
                // Index 1 is the second row (South). Index 2 in the third call lies past both
                // rows, and the asserts only check that rows 0 and 1 keep what was set.
                form.UpdateStatusSite(1, "RecordCount", 5, true);
                form.UpdateStatusSite(1, "State", "Processing 5 of 9 Records", false);
                form.UpdateStatusSite(2, "State", "out of range", false);
                form.LogWrite("**I**", "Service Load App Configuration");
            }).Wait();
            Pump();

            var grid = Find<DataGridView>("dgvStatus");
            // Rows keep the order of the array passed to SetStatusSites.
            Assert.Equal(new object[] { "North", "South" }, grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["SiteName"].Value));
            Assert.Equal(5, grid.Rows[1].Cells["RecordCount"].Value);
            Assert.Equal("Processing 5 of 9 Records", grid.Rows[1].Cells["State"].Value);
            Assert.Equal("Idle", grid.Rows[0].Cells["State"].Value);
            string log = Find<TextBox>("txtLog").Text;
            // No test code writes this line, so it must come from the form itself, since no
            // service is running.
            Assert.Contains("The service is not running", log);
            // The form writes each log entry as type and message joined by a comma.
            Assert.Contains("**I**,Service Load App Configuration", log);
        }

        [Fact]
        public void A_site_edited_and_saved_loads_back_and_the_service_reads_the_same_file()
        {
            Find<TabControl>("tabMain").SelectedIndex = 1;
            Pump();
            var grid = Find<DataGridView>("dgvSite");
            // dgvSite is a property list: it finds the row whose first cell holds the property
            // name and returns that row's second cell, which holds the value.
            DataGridViewCell Value(string name) => grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[0].Value == name).Cells[1];

            Find<TextBox>("txtLogFileName").Text = "bridge.log";
            Find<Button>("btnAddSite").PerformClick();
            Value("SiteName").Value = "North";
            Value("SiteCode").Value = "1001";
            Value("SitePassword").Value = "secret";
            Value("LeaveUnitName").Value = false;
            Value("FileFormatType").Value = "DIGIGATE.FIL";
            Value("PMSDataFilePath").Value = Path.Combine(TestSettings.Folder, "north.dat");
            // The cell holds "secret", but its displayed value is masked as "******".
            Assert.Equal("******", Value("SitePassword").FormattedValue);
            // A second site is added and then removed again, so Save must write only North, as the
            // Single below requires.
            Find<Button>("btnAddSite").PerformClick();
            Find<Button>("btnRemoveSite").PerformClick();
            Find<Button>("btnSave").PerformClick();
            Pump();

            // The raw file content is passed through Decrypt, and the result must end with a
            // closing brace.
            Assert.EndsWith("}", File.ReadAllText(ConfigurationHelper.GetConfigurationFileLocation()).Decrypt(), StringComparison.Ordinal);
            var saved = ConfigurationHelper.Load();
            var site = saved.SiteList.Single();
            Assert.Equal("bridge.log", saved.LogFileName);
            Assert.Equal(("North", "1001", "secret", false, "DIGIGATE.FIL"), (site.SiteName, site.SiteCode, site.SitePassword, site.LeaveUnitName, site.FileFormatType));
            Assert.Equal("North", Find<ListBox>("lstSites").Text);
            Assert.Contains("Settings saved", Find<TextBox>("txtLog").Text);
            string logFileName = null;
            var statusList = new List<clsAppStatusSite>();
            var processors = new List<SitePMSDataProcessor>();
            // The two delegates receive status updates and log lines; here they discard them.
            FileParser.LoadAppConfig(ref logFileName, statusList, processors, (i, n, v, increment) => { }, (type, message, fileOnly) => { });
            Assert.Equal("North", statusList.Single().SiteName);
            Assert.Equal("DIGIGATE.FIL", processors.Single().FileFormatType);
            // GetFullPath turns the returned name into a full path, which must lie in the settings
            // folder whether the name came back relative or absolute.
            Assert.Equal(Path.Combine(TestSettings.Folder, "bridge.log"), Path.GetFullPath(logFileName));
        }
    }
}
