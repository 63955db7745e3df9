/*
 * Loads the settings file, or starts from an empty site list, and fills the site list and the
 * settings grid from it. It then opens a duplex channel to the service with this form as the
 * callback target. The service's calls arrive on WCF threads, because the sync context is off, and
 * are posted to the UI thread, where they write the status grid and the log. Edits in the grid are
 * written straight into the selected Site through reflection, and the showingSite flag keeps the
 * grid's own refills from counting as edits. Save writes the file, and ConfigSaved then tells the
 * service.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Windows.Forms;
using RalveZo.Models;
using RalveZo.Utils;
using RalveZo.ValvivelBridgeWcfService;

namespace RalveZo
{
    /// <summary>
    /// The window through which a user watches the service (status grid and log, fed by the duplex
    /// callbacks) and edits the sites of the settings file.
    /// </summary>
    [CallbackBehavior(UseSynchronizationContext = false)]
    public partial class Form1 : Form, IValvivelBridgeWcfServiceCallback
    {
        /// <summary>
        /// Null when connecting failed, which is why every later call goes through ?.
        /// </summary>
        private IValvivelBridgeWcfService service;
        private AppConfig appConfig;
        private bool showingSite;

        public Form1()
        {
            InitializeComponent();
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            // A missing file gives a config with an empty, non-null SiteList, so the list code
            // below can still count and index it.
            appConfig = ConfigurationHelper.Load() ?? new AppConfig { SiteList = new List<Site>() };
            txtLogFileName.Text = appConfig.LogFileName;
            // With no sites this becomes SelectedIndex = Math.Min(0, -1) = -1, so nothing is
            // selected and the grid stays empty.
            ShowSiteList(0);
            try
            {
                // The first call is what actually reaches the service, so a service that is not
                // running shows up here as an exception, not at CreateChannel.
                service = new DuplexChannelFactory<IValvivelBridgeWcfService>(new InstanceContext(this), "*").CreateChannel();
                service.ProgressReport();
                AppendLog("**I**", "Connected to the service");
            }
            catch (Exception ex)
            {
                service = null;
                AppendLog("**E**", "The service is not running: " + ex.Message);
            }
        }

        private void AppendLog(string type, string message)
        {
            txtLog.AppendText(string.Concat(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), ",", type, ",", message, Environment.NewLine));
        }

        #region Service callbacks, handed to the UI thread

        public void LogWrite(string Type, string Message)
        {
            // This runs on a WCF thread that may not touch controls; BeginInvoke queues the work
            // on the UI thread and returns at once.
            BeginInvoke((Action)(() => AppendLog(Type, Message)));
        }

        public void SetStatusSites(global::ValvivelBridgeWcfService.AppStatusSite[] appStatusSites)
        {
            BeginInvoke((Action)(() =>
            {
                dgvStatus.Rows.Clear();
                foreach (var site in appStatusSites)
                {
                    dgvStatus.Rows.Add(site.SiteCode, site.SiteName, site.State, site.RecordCount, site.ErrorCount, site.LastProcessTime);
                }
                // Tells the service the grid now holds the full list, so its later
                // UpdateStatusSite indexes refer to these rows.
                service?.StatusListInitiated();
            }));
        }

        public void UpdateStatusSite(int Index, string PropertyName, object ItemValue, bool Increment)
        {
            BeginInvoke((Action)(() =>
            {
                // The service sends the value to show, an incremented count included.
                if (Index >= 0 && Index < dgvStatus.Rows.Count && dgvStatus.Columns.Contains(PropertyName))
                {
                    // The property name is matched against the column Name, so only the six column
                    // names work; any other name or an out-of-range row is dropped without error.
                    dgvStatus.Rows[Index].Cells[PropertyName].Value = ItemValue;
                }
            }));
        }

        #endregion

        #region Settings editor

        private void ShowSiteList(int selectedIndex)
        {
            lstSites.Items.Clear();
            lstSites.Items.AddRange(appConfig.SiteList.ToArray());
            // Clamps the wanted index: after removing down to two sites, 0 stays 0; after adding a
            // fourth, 3 selects the new one.
            lstSites.SelectedIndex = Math.Min(selectedIndex, appConfig.SiteList.Count - 1);
            // Called directly because setting SelectedIndex may raise no event, for example -1 on
            // an already empty list, which would leave stale rows in the grid.
            lstSites_SelectedIndexChanged(lstSites, EventArgs.Empty);
        }

        private void lstSites_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (showingSite) return;
            // Filling the cells raises CellValueChanged, which returns while this is set, so
            // loading never writes back into the Site.
            showingSite = true;
            dgvSite.Rows.Clear();
            if (lstSites.SelectedItem is Site site)
            {
                foreach (Configuration configuration in site.ToConfigurations())
                {
                    var row = dgvSite.Rows[dgvSite.Rows.Add(configuration.Name)];
                    // The Tag keeps the CellType, which the formatting and editing handlers use to
                    // mask passwords.
                    row.Tag = configuration.CellType;
                    // The column creates text cells, so the cell is swapped before the value is
                    // set, letting a check box receive a bool.
                    row.Cells[1] = NewValueCell(configuration.CellType);
                    row.Cells[1].Value = configuration.Value;
                }
            }
            showingSite = false;
        }

        private static DataGridViewCell NewValueCell(CellType cellType)
        {
            switch (cellType)
            {
                case CellType.YesNo:
                    return new DataGridViewCheckBoxCell();
                case CellType.ComboBox:
                    var comboBox = new DataGridViewComboBoxCell();
                    comboBox.Items.AddRange("PTI.DAT", "DIGIGATE.FIL", "");
                    return comboBox;
                default:
                    return new DataGridViewTextBoxCell();
            }
        }

        private void dgvSite_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            if (showingSite || e.RowIndex < 0 || e.ColumnIndex != 1 || !(lstSites.SelectedItem is Site site)) return;
            var row = dgvSite.Rows[e.RowIndex];
            // Column 0 holds the Site property name; the cell value is passed unconverted, so it
            // must already match the property's type.
            typeof(Site).GetProperty((string)row.Cells[0].Value).SetValue(site, row.Cells[1].Value);
            if ((string)row.Cells[0].Value == nameof(Models.Site.SiteName))
            {
                // Shows the new name in the list; the grid and its current cell stay.
                showingSite = true;
                // Reassigning the item makes the list redraw it with the new SiteName.
                lstSites.Items[lstSites.SelectedIndex] = site;
                showingSite = false;
            }
        }

        private void dgvSite_CurrentCellDirtyStateChanged(object sender, EventArgs e)
        {
            // Check boxes and drop-downs write their value at once, not when the cell is left.
            if (!(dgvSite.CurrentCell is DataGridViewTextBoxCell))
            {
                dgvSite.CommitEdit(DataGridViewDataErrorContexts.Commit);
            }
        }

        private void dgvSite_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e.ColumnIndex == 1 && dgvSite.Rows[e.RowIndex].Tag is CellType.Password && e.Value is string password)
            {
                // Only the shown text is masked, so "abc" appears as "***" while the cell value
                // stays "abc".
                e.Value = new string('*', password.Length);
                e.FormattingApplied = true;
            }
        }

        private void dgvSite_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            if (e.Control is TextBox textBox)
            {
                // The grid reuses one TextBox for all cells, so this is set on every edit, to true
                // or to false.
                textBox.UseSystemPasswordChar = dgvSite.CurrentRow.Tag is CellType.Password;
            }
        }

        private void txtLogFileName_TextChanged(object sender, EventArgs e)
        {
            // Only the in-memory config changes; nothing reaches the file until Save.
            appConfig.LogFileName = txtLogFileName.Text;
        }

        private void btnAddSite_Click(object sender, EventArgs e)
        {
            appConfig.SiteList.Add(ConfigurationHelper.DefaultSite);
            // Selects the new last entry so its settings show at once.
            ShowSiteList(appConfig.SiteList.Count - 1);
        }

        private void btnRemoveSite_Click(object sender, EventArgs e)
        {
            if (lstSites.SelectedItem is Site site)
            {
                appConfig.SiteList.Remove(site);
                ShowSiteList(0);
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // Commits a text cell still being edited, so its value reaches the Site before the
            // config is written.
            dgvSite.EndEdit();
            try
            {
                ConfigurationHelper.Save(appConfig, ConfigSaved);
            }
            catch (Exception ex)
            {
                AppendLog("**E**", "The settings were not saved: " + ex.Message);
            }
        }

        private void ConfigSaved()
        {
            try
            {
                // A failure here is only logged: the file is already written, so the saved message
                // below still follows.
                service?.NotifyAppConfigChanged();
            }
            catch (Exception ex)
            {
                AppendLog("**E**", "The service was not told of the new settings: " + ex.Message);
            }
            AppendLog("**I**", "Settings saved to " + ConfigurationHelper.GetConfigurationFileLocation());
        }

        #endregion
    }
}
