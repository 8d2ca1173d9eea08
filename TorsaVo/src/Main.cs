using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Net;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Linq;
using System.Threading;
using System.Timers;
using System.ServiceProcess;
using System.Drawing;

namespace TorsaVo {
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class Main:Form {
        #region "DECLARATION"
        private delegate void SetColorDelegate(Control ctl, Color clr);
        private delegate void SetTextDelegate(Control ctl, string text);
        [DllImport("kernel32", EntryPoint="CallNamedPipeA", CharSet=CharSet.Ansi, ExactSpelling=true, SetLastError=true)]
        private static extern int CallNamedPipe([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpNamedPipeName, ref int lpInBuffer, int nInBufferSize, ref byte lpOutBuffer, int nOutBufferSize, ref int lpBytesRead, int nTimeOut);
        #endregion
        #region "INITIALIZE"
        private ColumnHeader m_SortingColumn;
        private string[,] m_services;
        private Thread _pipeThread;
        private System.Timers.Timer _refreshTimer;
        private int _refreshInterval;
        public Main() {
            Load += Main_Load;
            FormClosed += Main_FormClosed;
            // One row, five columns: 0 service name, 1 display name, 2 description, 3 port text, 4
            // executable file name beside this program.
            m_services = new string[1, 5];
            // Default poll period in milliseconds: 600000 ms is 10 minutes between status requests
            // to the service.
            this._refreshInterval = 600000;
            InitializeComponent();
            // Mono's ToolStripPanel, left to size itself, keeps to one row and hides the toolbar
            // under the menu; fixed, it takes the height of its rows. Its rows size a toolbar
            // only when they are laid out, so the toolbar spans its row to leave room for the
            // status texts that come later.
            this.ToolStripContainer.TopToolStripPanel.AutoSize = false;
            this.tStrip.Stretch = true;
        }

        /// <summary>
        /// Handles the FormClosed event of the Main control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.FormClosedEventArgs"/> instance containing the event data.</param>
        private void Main_FormClosed(object sender, FormClosedEventArgs e) {
            Interaction.SaveSetting(Application.ProductName, "Screen", "View", Conversions.ToString((int)this.lstView.View));
            // The pipe thread may still be blocked in CallNamedPipe for up to 30 seconds; it is
            // aborted rather than awaited so the form can close at once.
            this._pipeThread.Abort();
        }
        
        /// <summary>
        /// Loads the services.
        /// </summary>
        private void LoadServices() {
            if (!this.lstView.Visible) {
                this.lstView.Visible = true;
            }
            try {
                Cursor.Current = Cursors.WaitCursor;
                this.ResetTBButtons();
                this.lstView.Items.Clear();
                this.lstView.Columns.Clear();
                this.lstView.Sorting = SortOrder.None;
                this.lstView.Tag = "SERVICE";
                this.lstView.ContextMenuStrip = this.cmsServices;
                this.lstView.Columns.Add("Service Name", 150, HorizontalAlignment.Left);
                this.lstView.Columns.Add("Status", 70, HorizontalAlignment.Left);
                this.lstView.Columns.Add("Port", 140, HorizontalAlignment.Left);
                this.lstView.Columns.Add("Description", 230, HorizontalAlignment.Left);
                ListViewItem li;
                ServiceController sc = null;
                // UBound gives the last index, not the count, so the loop runs 0..0 for the single
                // configured service.
                for (int ctr = 0; ctr <= Information.UBound(this.m_services, 1); ctr++) {
                    li = this.lstView.Items.Add(this.m_services[ctr, 1], "SERVICE");
                    // The row index is kept in Tag so that start and stop can find the m_services
                    // row even after the list has been re-sorted.
                    li.Tag = ctr;
                    try {
                        // Opening a controller for a service that is not installed throws when
                        // Status is read; the catch below shows such a service as stopped with an
                        // empty status.
                        sc = new ServiceController(this.m_services[ctr, 0]);
                        li.SubItems.Add(sc.Status.ToString());
                        if ((sc.Status.ToString().ToUpperInvariant() != "RUNNING")) {
                            li.ImageKey = "SERVICE_S";
                        }
                    }
                    catch (Exception ex) {
                        li.ImageKey = "SERVICE_S";
                        // An empty status sub-item keeps column positions aligned with installed
                        // rows and lets the selection handler treat it as stopped.
                        li.SubItems.Add("");
                    }
                    li.SubItems.Add(this.m_services[ctr, 3]);
                    li.SubItems.Add(this.m_services[ctr, 2]);
                    sc?.Dispose();
                    sc = null;
                }
                // Assumes at least one row; selecting it sets the Run and Stop buttons through the
                // selection handler.
                this.lstView.Items[0].Selected = true;
            }
            catch (Exception ex) {
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
            }
        }

        /// <summary>
        /// Loads the LS.
        /// </summary>
        private void LoadLS() {
            if (!this.pnlLS.Visible) {
                this.pnlLS.Visible = true;
            }
            this.cboListenIP.Items.Clear();
            this.lstView.Tag = "LS";
            string strTemp = ConfigOpt.GetOption("IP", string.Empty);
            // Lite mode ("L") always turns off central logging; the stored ChatLog value counts
            // only in central mode ("C", the default).
            if (ConfigOpt.GetOption("Mode", "C") == "L") {
                this.optLite.Checked = true;
                this.chkLog.Checked = false;                
            }else {
                this.optCentral.Checked = true;
                this.chkLog.Checked = Conversions.ToBoolean(ConfigOpt.GetOption("ChatLog", "false"));
            }
            this.txtLogPath.Text = ConfigOpt.GetOption("ChatLogPath", string.Empty);
            this.txtCompanyName.Text = modSettingEnc.DecryptStr(ConfigOpt.GetOption("CompanyName", string.Empty), "OM");
            this.txtOMRegID.Text = modSettingEnc.DecryptStr(ConfigOpt.GetOption("OMRegID", string.Empty), "OM");
            var iplist = Dns.GetHostAddresses(Dns.GetHostName());
            foreach (IPAddress ip in iplist) {
                this.cboListenIP.Items.Add(ip.ToString());
                // Selects the saved address when it is one of this host's addresses; a saved
                // address that is no longer present leaves nothing selected and falls back to the
                // first item below.
                if (ip.ToString() == strTemp) {
                    this.cboListenIP.SelectedIndex = this.cboListenIP.Items.Count - 1;
                }                
            }
            // "ALL" is not a host address, so it is added as an extra entry and selected.
            if (Strings.UCase(strTemp) == "ALL") {
                this.cboListenIP.Items.Add(strTemp);
                this.cboListenIP.SelectedIndex = this.cboListenIP.Items.Count - 1;
            }
            if (this.cboListenIP.SelectedIndex < 0 & this.cboListenIP.Items.Count > 0) {
                this.cboListenIP.SelectedIndex = 0;
            }
            this.lblHostName.Text = "(" + Dns.GetHostName() + ")";
            // An empty IP option means listening on the host name's default address.
            if (strTemp == "") {
                this.optListenByHostName.Checked = true;
            }else {
                this.optListenByIP.Checked = true;
            }
            this.txtCompanyName.Focus();
        }

        /// <summary>
        /// Loads the cs.
        /// </summary>
        private void LoadCS() {
            if (!this.pnlCS.Visible) {
                this.pnlCS.Visible = true;
            }
            this.lstView.Tag = "CS";
            if (ConfigOpt.GetOption("CS", string.Empty) == "Y") {
                this.chkCSConnect.Checked = true;                
            }else {
                this.chkCSConnect.Checked = false;
            }
            this.txtChatServer.Text = ConfigOpt.GetOption("CSServer", string.Empty);
            this.txtAccessKey.Text = modSettingEnc.DecryptStr(ConfigOpt.GetOption("Access", string.Empty), "OM");
            string strEnc = ConfigOpt.GetOption("EncType", string.Empty);
            // An empty EncType means no encryption; "S" uses the system key; any other value is
            // treated as a custom key stored encrypted in EncText.
            if (string.IsNullOrEmpty(strEnc)) {
                this.chkEncryption.Checked = false;
                this.gbEncrypt.Enabled = false;
                this.txtCustomKey.Text = null;
                this.optSystemKey.Checked = true;
                this.optCustomKey.Checked = false;
            }else {
                this.chkEncryption.Checked = true;
                this.gbEncrypt.Enabled = true;
                if (strEnc == "S") {
                    this.optSystemKey.Checked = true;
                    this.txtCustomKey.Text = string.Empty;
                    this.txtCustomKey.Enabled = false;
                }else {
                    this.optCustomKey.Checked = true;
                    this.txtCustomKey.Text = modSettingEnc.DecryptStr(ConfigOpt.GetOption("EncText", string.Empty), "OM");
                    this.txtCustomKey.Enabled = true;
                }
            }
            if (string.IsNullOrEmpty(ConfigOpt.GetOption("Proxy", string.Empty))) {
                this.chkProxy.Checked = false;
                this.gbProxy.Enabled = false;
                // With the proxy off, only the port is reset to 1180 and the other proxy fields
                // keep whatever text they had.
                this.txtProxyPort.Text = "1180";
            }else {
                this.chkProxy.Checked = true;
                this.gbProxy.Enabled = true;
                this.txtProxyServer.Text = ConfigOpt.GetOption("ProxyServer", string.Empty);
                // Val keeps only a leading number, so "8080x" gives 8080 and text gives 0; 0 falls
                // back to the default port 1180.
                this.txtProxyPort.Text = Conversions.ToString(Conversion.Val(ConfigOpt.GetOption("ProxyPort", "1180")));
                if (Conversion.Val(this.txtProxyPort.Text) == 0d) {
                    this.txtProxyPort.Text = "1180";
                }
                this.txtProxyUser.Text = ConfigOpt.GetOption("ProxyUser", string.Empty);
                this.txtProxyPassword.Text = modSettingEnc.DecryptStr(ConfigOpt.GetOption("ProxyPw", string.Empty), "OM");
            }
        }
        #endregion
        #region "CONTROLS"
        private void Main_Load(object sender, EventArgs e) {
            
            // The view is saved as the integer value of the View enum: 0 LargeIcon, 1 Details, 2
            // SmallIcon, 3 List, 4 Tile; unknown values fall back to Details.
            string savedView = Interaction.GetSetting(Application.ProductName, "Screen", "View", Conversions.ToString((int)View.Details));
            if (savedView != Conversions.ToString((int)View.LargeIcon)) {
                if (savedView == Conversions.ToString((int)View.SmallIcon)) {
                    this.SetView(View.SmallIcon);
                }else if (savedView == Conversions.ToString((int)View.List)) {
                    this.SetView(View.List);
                }else if (savedView == Conversions.ToString((int)View.Tile)) {
                    this.SetView(View.Tile);
                }else {
                    this.SetView(View.Details);
                }
            }else {
                this.SetView(View.LargeIcon);
            }
            this.m_services[0, 0] = "VeldaLorLS";
            this.m_services[0, 1] = "VeldaLor Server";
            this.m_services[0, 2] = "VeldaLor Server";            
            this.m_services[0, 3] = "TCP:14221";
            this.m_services[0, 4] = "VeldaLorServerService.exe";
            // Settings come from ls.cfg beside the executable and must be loaded before any panel
            // reads options.
            ConfigOpt.Initialize(Path.GetDirectoryName(Application.ExecutablePath) + "\\ls.cfg");
            this.btnServices_Click(null, null);
            // The first status poll runs on a background thread so the up-to-30-second pipe wait
            // does not block the form; IsBackground lets the process exit while it waits.
            this._pipeThread = new Thread(new ThreadStart(PipeServer));
            this._pipeThread.IsBackground = true;
            this._pipeThread.Start();
            this.RefreshStatusText();
            

            // Configure the refresh timer
            this._refreshTimer = new System.Timers.Timer();
            this._refreshTimer.Interval = this._refreshInterval;
            this._refreshTimer.Enabled = true;
            // Elapsed fires on a thread-pool thread, not the UI thread; PipeServer reaches the
            // controls only through SetLSStatus and SetCSStatus, which marshal back with Invoke.
            this._refreshTimer.Elapsed += (a0, a1) => this._refreshTimerElapsed();
            // An argument starting with "uninstall" stops and removes every listed service, then
            // closes the form without user interaction.
            var s = Environment.GetCommandLineArgs();
            for (int i = 0; i < s.Length; i++) {
                if (s[i].StartsWith("uninstall")) {
                    foreach (ListViewItem li in this.lstView.Items) {
                        li.Selected = true;
                        this.mnuServiceStop_Click(null, null);
                    }
                    this.Close();
                }
            }
        }

        /// <summary>
        /// Handles the Elapsed event of the _refreshTimer.
        /// </summary>
        private void _refreshTimerElapsed() {
            // Start and stop shorten the interval to 10 seconds for a quick follow-up poll; this
            // puts it back to the 600000 ms (10 minute) default after that one tick.
            this._refreshTimer.Interval = this._refreshInterval;
            this.PipeServer();
        }

        /// <summary>
        /// Pipes the server.
        /// </summary>
        private void PipeServer() {
            string text;
            int cbBytesRead = default;
            // The buffer holds BUFFER_SIZE + 1 = 1024 bytes, but only 1023 are offered to the pipe
            // call as the read size.
            int BUFFER_SIZE = 1023;
            // Buffer[0] is passed by ref as the start of the output block, so the array must stay
            // at least BUFFER_SIZE bytes long.
            byte[] Buffer = new byte[BUFFER_SIZE + 1];
            Buffer[0] = 0;
            try {
                string namedPipe = "\\\\.\\pipe\\VeldaLorLS";
                // CallNamedPipe connects, writes, reads one reply and closes in a single call,
                // waiting up to 30000 ms for the pipe; a return of zero means no server answered,
                // so the status text stays empty and nothing changes.
                if (CallNamedPipe(ref namedPipe, ref BUFFER_SIZE, Strings.Len(BUFFER_SIZE), ref Buffer[0], BUFFER_SIZE, ref cbBytesRead, 30000) > 0) {
                    // Trims the 1024-byte buffer to the bytes actually read, so trailing zeros
                    // never reach the ASCII string; with cbBytesRead of 0 the result is an empty
                    // array.
                    Buffer = (byte[])Utils.CopyArray(Buffer, new byte[cbBytesRead - 1 + 1]);
                    text = System.Text.Encoding.ASCII.GetString(Buffer);
                }else {
                    text = "";
                }
                if (string.IsNullOrEmpty(text)) {
                    return;
                }
                try {
                    // The reply is two status fields joined by "<D>", server status first and
                    // chat-server status second; any other number of fields is ignored, and an
                    // empty field leaves its label unchanged.
                    string[] TextArr = Strings.Split(text, "<D>");
                    if (TextArr.Length == 2) {
                        if (TextArr[0].Length > 0) {
                            this.SetLSStatus(this, TextArr[0]);
                        }
                        if (TextArr[1].Length > 0) {
                            this.SetCSStatus(this, TextArr[1]);
                        }
                    }
                }
                catch (Exception ex) {
                }

            }
            catch (Exception ex) {
            }
        }

        /// <summary>
        /// Sets the CS status.
        /// </summary>
        /// <param name="frm">The FRM.</param>
        /// <param name="text">The text.</param>
        private void SetCSStatus(Main frm, string text) {
            // Called from the pipe thread, so the update is re-dispatched onto the form's thread
            // before any control is touched.
            if (frm.InvokeRequired) {
                object[] args = { frm, text };
                frm.Invoke(new SetTextDelegate((a0, a1) => SetCSStatus((Main)a0, a1)), args);
            }else {
                // Only shows pipe status while the first service row carries the running icon;
                // when it shows "SERVICE_S" RefreshStatusText writes STOPPED instead, and a late
                // reply must not overwrite that.
                if (Operators.CompareString(frm.lstView.Items[0].ImageKey, "SERVICE", false) == 0) {
                    frm.tStrip.Items["ToolStripCSStatus"].Text = "Chat Server Connection: " + text;
                    // Any reply containing "Err" is painted red; InStr is 1-based, so a match at
                    // the start returns 1 and still counts.
                    if (Strings.InStr(text, "Err") > 0) {
                        frm.tStrip.Items["ToolStripCSStatus"].ForeColor = Color.Red;
                    }else {
                        frm.tStrip.Items["ToolStripCSStatus"].ForeColor = Color.Black;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the LS status.
        /// </summary>
        /// <param name="frm">The FRM.</param>
        /// <param name="text">The text.</param>
        private void SetLSStatus(Main frm, string text) {
            if (frm.InvokeRequired) {
                object[] args = { frm, text };
                frm.Invoke(new SetTextDelegate((a0, a1) => SetLSStatus((Main)a0, a1)), args);
            }else {
                // Same guard as in SetCSStatus: a reply that arrives after the service is shown
                // stopped is dropped.
                if (Operators.CompareString(frm.lstView.Items[0].ImageKey, "SERVICE", false) == 0) {
                    frm.tStrip.Items["ToolStripLSStatus"].Text = "VeldaLor Server Status: " + text;
                    if (Strings.InStr(text, "Err") > 0) {
                        frm.tStrip.Items["ToolStripLSStatus"].ForeColor = Color.Red;
                    }else {
                        frm.tStrip.Items["ToolStripLSStatus"].ForeColor = Color.Black;
                    }
                }
            }
        }

        /// <summary>
        /// Clears the status text.
        /// </summary>
        private void ClearStatusText() {
            this.ToolStripLSStatus.Text = string.Empty;
            this.ToolStripLSStatus.ForeColor = Color.Black;
            this.ToolStripCSStatus.Text = string.Empty;
            this.ToolStripCSStatus.ForeColor = Color.Black;
        }

        /// <summary>
        /// Refreshes the status text.
        /// </summary>
        private void RefreshStatusText() {
            this.ClearStatusText();
            if (this.lstView.Items.Count > 0) {
                // The icon key is the only record of running state here: "SERVICE" means running,
                // anything else is shown as stopped without asking the pipe.
                if (Operators.CompareString(this.lstView.Items[0].ImageKey, "SERVICE", false) != 0) {
                    this.ToolStripLSStatus.Text = "VeldaLor Server Status: STOPPED!";
                    this.ToolStripLSStatus.ForeColor = Color.Red;
                    this.ToolStripCSStatus.Text = string.Empty;
                    this.ToolStripCSStatus.ForeColor = Color.Black;
                }else {
                    // A Thread cannot be restarted once finished, so a new one is made for each
                    // poll; one that is still waiting on the pipe is left alone, so two polls
                    // never overlap.
                    if (!this._pipeThread.IsAlive) {
                        this._pipeThread = new Thread(new ThreadStart(PipeServer));
                        this._pipeThread.IsBackground = true;
                        this._pipeThread.Start();
                    }
                }
            }
        }

        /// <summary>
        /// Restarts the LSservice.
        /// </summary>
        private void RestartLSservice() {
            if (this.lstView.Items.Count > 0) {
                this.lstView.Items[0].Selected = true;
                // Stop then start, so the service picks up the configuration file just written;
                // both act on the first row, which is selected first.
                this.tsbStop_Click(null, null);
                this.tsbRun_Click(null, null);
            }
        }

        /// <summary>
        /// Resets the TB buttons.
        /// </summary>
        private void ResetTBButtons() {
            this.tsbRun.Enabled = false;
            this.tsbStop.Enabled = false;
        }

        /// <summary>
        /// Handles the Click event of the ExitToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void ExitToolStripMenuItem_Click(object sender, EventArgs e) {
            this.Close();
        }
        
        /// <summary>
        /// Handles the Click event of the ToolBarToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void ToolBarToolStripMenuItem_Click(object sender, EventArgs e) {
            this.ToolBarToolStripMenuItem.Checked = !this.ToolBarToolStripMenuItem.Checked;
            this.tStrip.Visible = this.ToolBarToolStripMenuItem.Checked;
        }

        /// <summary>
        /// Handles the Click event of the StatusBarToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void StatusBarToolStripMenuItem_Click(object sender, EventArgs e) {
            this.StatusBarToolStripMenuItem.Checked = !this.StatusBarToolStripMenuItem.Checked;
            this.StatusStrip.Visible = this.StatusBarToolStripMenuItem.Checked;
        }

        /// <summary>
        /// Toggles the folders visible.
        /// </summary>
        private void ToggleFoldersVisible() {
            this.FoldersToolStripMenuItem.Checked = !this.FoldersToolStripMenuItem.Checked;
            this.FoldersToolStripButton.Checked = this.FoldersToolStripMenuItem.Checked;
            this.SplitContainer.Panel1Collapsed = !this.FoldersToolStripMenuItem.Checked;
        }

        /// <summary>
        /// Handles the Click event of the FoldersToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void FoldersToolStripMenuItem_Click(object sender, EventArgs e) {
            this.ToggleFoldersVisible();
        }

        /// <summary>
        /// Handles the Click event of the FoldersToolStripButton control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void FoldersToolStripButton_Click(object sender, EventArgs e) {
            this.ToggleFoldersVisible();
        }

        /// <summary>
        /// Sets the view.
        /// </summary>
        /// <param name="View">The view.</param>
        private void SetView(View View) {
            ToolStripMenuItem TSMIToCheck = null;
            switch (View) {
                case View.Details:
                    TSMIToCheck = this.DetailsToolStripMenuItem;
                    break;
                case View.LargeIcon:
                    TSMIToCheck = this.LargeIconsToolStripMenuItem;
                    break;
                case View.List:
                    TSMIToCheck = this.ListToolStripMenuItem;
                    break;
                case View.SmallIcon:
                    TSMIToCheck = this.SmallIconsToolStripMenuItem;
                    break;
                case View.Tile:
                    TSMIToCheck = this.TileToolStripMenuItem;
                    break;
                default:
                    // Any value outside the enum falls back to Details.
                    View = View.Details;
                    TSMIToCheck = this.DetailsToolStripMenuItem;
                    break;
            }
            // The check mark follows the chosen view; every drop-down item must be a
            // ToolStripMenuItem or this cast throws.
            foreach (ToolStripMenuItem TSMIViewOption in this.ListViewToolStripButton.DropDownItems) {
                if (TSMIViewOption == TSMIToCheck) {
                    TSMIViewOption.Checked = true;
                }else {
                    TSMIViewOption.Checked = false;
                }
            }
            this.lstView.View = View;
        }

        /// <summary>
        /// Handles the Click event of the ListToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void ListToolStripMenuItem_Click(object sender, EventArgs e) {
            this.SetView(View.List);
        }

        /// <summary>
        /// Handles the Click event of the DetailsToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void DetailsToolStripMenuItem_Click(object sender, EventArgs e) {
            this.SetView(View.Details);
        }

        /// <summary>
        /// Handles the Click event of the LargeIconsToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void LargeIconsToolStripMenuItem_Click(object sender, EventArgs e) {
            this.SetView(View.LargeIcon);
        }

        /// <summary>
        /// Handles the Click event of the SmallIconsToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void SmallIconsToolStripMenuItem_Click(object sender, EventArgs e) {
            this.SetView(View.SmallIcon);
        }

        /// <summary>
        /// Handles the Click event of the TileToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void TileToolStripMenuItem_Click(object sender, EventArgs e) {
            this.SetView(View.Tile);
        }
        
        /// <summary>
        /// Handles the ColumnClick event of the lstView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.ColumnClickEventArgs"/> instance containing the event data.</param>
        private void lstView_ColumnClick(object sender, ColumnClickEventArgs e) {
            ColumnHeader newSortingColumn = this.lstView.Columns[e.Column];
            SortOrder sortingOrder = default;
            if (this.m_SortingColumn == null) {
                sortingOrder = SortOrder.Ascending;
            }else {
                if (newSortingColumn.Equals(this.m_SortingColumn)) {
                    // Clicking the same column again flips the order: a "> " (ascending) marker
                    // turns into descending.
                    if (this.m_SortingColumn.Text.StartsWith("> ")) {
                        sortingOrder = SortOrder.Descending;
                    }else {
                        sortingOrder = SortOrder.Ascending;
                    }
                }else {
                    sortingOrder = SortOrder.Ascending;
                }
                // Strips the two-character "> " or "< " marker from the previous sort column
                // before a marker is put on the new one.
                this.m_SortingColumn.Text = this.m_SortingColumn.Text.Substring(2);
            }
            this.m_SortingColumn = newSortingColumn;
            if (sortingOrder == SortOrder.Ascending) {
                this.m_SortingColumn.Text = "> " + this.m_SortingColumn.Text;
            }else {
                this.m_SortingColumn.Text = "< " + this.m_SortingColumn.Text;
            }
            this.lstView.ListViewItemSorter = new ListViewComparer(e.Column, sortingOrder);
            this.lstView.Sort();
        }

        /// <summary>
        /// Handles the ItemSelectionChanged event of the lstView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.ListViewItemSelectionChangedEventArgs"/> instance containing the event data.</param>
        private void lstView_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e) {
            if (this.lstView.SelectedItems.Count > 0) {
                string strStatus = this.lstView.SelectedItems[0].SubItems[1].Text.ToUpperInvariant();
                if ((strStatus == "RUNNING")) {
                    this.tsbRun.Enabled = false;
                    this.tsbStop.Enabled = true;
                }else if ((strStatus == "PAUSED")) {
                    this.tsbRun.Enabled = true;
                    this.tsbStop.Enabled = true;
                }else if ((strStatus == "STOPPED") | (strStatus == string.Empty)) {
                    this.tsbRun.Enabled = true;
                    this.tsbStop.Enabled = false;
                }else {
                    this.tsbRun.Enabled = false;
                    this.tsbStop.Enabled = false;
                }                
            }else {
                this.tsbRun.Enabled = false;
                this.tsbStop.Enabled = false;
                this.mnuServiceProperties.Enabled = false;
            }
            this.mnuServiceStart.Enabled = this.tsbRun.Enabled;
            this.mnuServiceStop.Enabled = this.tsbStop.Enabled;
        }

        /// <summary>
        /// Handles the Click event of the btnLinkServer control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnLinkServer_Click(object sender, EventArgs e) {
            this.resetButtons();
            this.lblBtnLinkServer.BorderStyle = BorderStyle.FixedSingle;
            this.LoadLS();
        }

        /// <summary>
        /// Handles the Click event of the btnServices control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnServices_Click(object sender, EventArgs e) {
            this.resetButtons();
            this.lblBtnServices.BorderStyle = BorderStyle.FixedSingle;
            this.LoadServices();
        }

        /// <summary>
        /// Handles the Click event of the btnChatServer control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnChatServer_Click(object sender, EventArgs e) {
            this.resetButtons();
            this.lblBtnChatServer.BorderStyle = BorderStyle.FixedSingle;
            this.LoadCS();
        }

        /// <summary>
        /// Resets the buttons.
        /// </summary>
        private void resetButtons() {
            this.lblBtnChatServer.BorderStyle = BorderStyle.None;
            this.lblBtnLinkServer.BorderStyle = BorderStyle.None;
            this.lblBtnServices.BorderStyle = BorderStyle.None;
            if (this.lstView.Visible) {
                this.lstView.Visible = false;
            }
            if (this.pnlCS.Visible) {
                this.pnlCS.Visible = false;
            }
            if (this.pnlLS.Visible) {
                this.pnlLS.Visible = false;
            }
        }

        /// <summary>
        /// Handles the Click event of the tsbRefresh control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void tsbRefresh_Click(object sender, EventArgs e) {
            // Tag records which panel is shown, so Refresh and both Reset buttons reload that
            // panel from the stored configuration.
            switch (this.lstView.Tag) {
                case "SERVICE":
                    this.LoadServices();
                    break;
                case "LS":
                    this.LoadLS();
                    break;
                case "CS":
                    this.LoadCS();
                    break;
            }            
            this.RefreshStatusText();
        }

        /// <summary>
        /// Handles the Click event of the mnuServiceStart control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void mnuServiceStart_Click(object sender, EventArgs e) {
            if (this.lstView.SelectedItems.Count > 0) {
                this.Cursor = Cursors.WaitCursor;
                short index = Conversions.ToShort(this.lstView.SelectedItems[0].Tag);
                string file = Path.GetDirectoryName(Application.ExecutablePath) + "\\" + this.m_services[index, 4];
                try {
                    if (!File.Exists(file)) {
                        throw new Exception("This application is not properly installed!\r\n\r\nThe following file is missing:\r\n" + file + "\r\n\r\nPlease reinstall!");
                    }
                    // Starting means installing the service and running the executable; a false
                    // return leaves the row as it was.
                    if (Service.InstallService(this.m_services[index, 0], this.m_services[index, 1], this.m_services[index, 2], file)) {
                        this.lstView.SelectedItems[0].SubItems[1].Text = "Running";
                        this.lstView.SelectedItems[0].ImageKey = "SERVICE";
                    }
                }
                catch (Exception ex) {
                    // On any failure the half-installed service is removed again, so the next
                    // start begins from a clean state.
                    Service.UninstallService(this.m_services[index, 0]);
                    this.lstView.SelectedItems[0].SubItems[1].Text = string.Empty;
                    this.lstView.SelectedItems[0].ImageKey = "SERVICE_S";
                    this.Cursor = Cursors.Default;
                    var errMsg = ex.Message;
                    if (errMsg.Contains("Unable to start this service"))
                        errMsg += "\r\nFor permission related issues, Try running TorsaVo.exe by right click > Run as Administrator.";
                    Interaction.MsgBox(errMsg, MsgBoxStyle.Critical, null);
                }
                // Called with null arguments only to re-sync the Run/Stop buttons and menu items
                // with the new status text.
                this.lstView_ItemSelectionChanged(null, null);
                this.Cursor = Cursors.Default;
                this.RefreshStatusText();
                // Polls again after 10 seconds, rather than the normal 10 minutes, so the new
                // service state shows soon; the Elapsed handler restores the long interval.
                this._refreshTimer.Interval = 10d * 1000;
            }
        }

        /// <summary>
        /// Handles the Click event of the mnuServiceStop control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void mnuServiceStop_Click(object sender, EventArgs e) {
            if (this.lstView.SelectedItems.Count > 0) {
                this.Cursor = Cursors.WaitCursor;
                try {
                    short index = Conversions.ToShort(this.lstView.SelectedItems[0].Tag);
                    // Stopping removes the service completely; the row is then shown as not
                    // installed.
                    Service.UninstallService(this.m_services[index, 0]);
                    this.lstView.SelectedItems[0].SubItems[1].Text = string.Empty;
                    this.lstView.SelectedItems[0].ImageKey = "SERVICE_S";
                }
                catch (Exception ex) {
                    Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                }
                this.lstView_ItemSelectionChanged(null, null);
                this.Cursor = Cursors.Default;
                this.RefreshStatusText();
                // Same short 10-second follow-up poll as after a start.
                this._refreshTimer.Interval = 10d * 1000;
            }
        }

        /// <summary>
        /// Handles the Click event of the tsbRun control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void tsbRun_Click(object sender, EventArgs e) {
            this.mnuServiceStart_Click(null, null);
        }

        /// <summary>
        /// Handles the Click event of the tsbStop control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void tsbStop_Click(object sender, EventArgs e) {
            this.mnuServiceStop_Click(null, null);
        }

        /// <summary>
        /// Handles the Click event of the AboutToolStripMenuItem control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void AboutToolStripMenuItem_Click(object sender, EventArgs e) {
            My.MyProject.Forms.frmAbout.ShowDialog();
        }

        /// <summary>
        /// Handles the Click event of the btnCSSave control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnCSSave_Click(object sender, EventArgs e) {
            try {
                if (this.chkCSConnect.Checked) {
                    if (Strings.Trim(this.txtChatServer.Text).Length == 0) {
                        Interaction.MsgBox("Server is required!", MsgBoxStyle.OkOnly, null);
                        this.txtChatServer.Focus();
                        return;
                    }
                    if (Strings.Trim(this.txtAccessKey.Text).Length == 0) {
                        Interaction.MsgBox("Access Key is required!", MsgBoxStyle.OkOnly, null);
                        this.txtAccessKey.Focus();
                        return;
                    }
                    // A custom key is required only when encryption is on and the custom option is
                    // chosen; the system key needs no text.
                    if ((this.chkEncryption.Checked & this.optCustomKey.Checked & Strings.Trim(this.txtCustomKey.Text).Length == 0)) {
                        Interaction.MsgBox("Custom Key is required!", MsgBoxStyle.OkOnly, null);
                        this.txtCustomKey.Focus();
                        return;
                    }
                }
                if (this.chkCSConnect.Checked) {
                    ConfigOpt.SetOption("CS", "Y");
                }else {
                    ConfigOpt.SetOption("CS", string.Empty);
                }
                ConfigOpt.SetOption("CSServer", this.txtChatServer.Text.Trim());
                ConfigOpt.SetOption("Access", modSettingEnc.EncryptStr(Strings.Trim(this.txtAccessKey.Text), "OM"));
                if (this.chkEncryption.Checked) {
                    if (this.optSystemKey.Checked) {
                        ConfigOpt.SetOption("EncType", "S");
                        ConfigOpt.SetOption("EncText", string.Empty);
                    }else {
                        ConfigOpt.SetOption("EncType", "C");
                        ConfigOpt.SetOption("EncText", modSettingEnc.EncryptStr(Strings.Trim(this.txtCustomKey.Text), "OM"));
                    }
                }else {
                    // EncText is left untouched when encryption is turned off, so a later reload
                    // still finds the old custom key.
                    ConfigOpt.SetOption("EncType", string.Empty);
                }
                if (this.chkProxy.Checked) {
                    ConfigOpt.SetOption("Proxy", "Y");
                }else {
                    ConfigOpt.SetOption("Proxy", string.Empty);
                }
                ConfigOpt.SetOption("ProxyServer", Strings.Trim(this.txtProxyServer.Text));
                // Stored through Val, so a non-numeric port is saved as 0, which the loader then
                // turns back into 1180.
                ConfigOpt.SetOption("ProxyPort", Conversions.ToString(Conversion.Val(this.txtProxyPort.Text)));
                ConfigOpt.SetOption("ProxyUser", Strings.Trim(this.txtProxyUser.Text));
                ConfigOpt.SetOption("ProxyPw", modSettingEnc.EncryptStr(this.txtProxyPassword.Text.Trim(), "OM"));
                ConfigOpt.Store();
                this.RestartLSservice();
            }
            catch (Exception ex) {
                Interaction.MsgBox(ex.Message, MsgBoxStyle.Critical, null);
            }
        }

        /// <summary>
        /// Handles the Click event of the btnLSSave control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnLSSave_Click(object sender, EventArgs e) {
            try {
                // The company name is required only with a registration ID; without an ID the name
                // is cleared so the two are never stored apart.
                if (this.txtOMRegID.Text.Trim().Length > 0)
                {
                    if (Strings.Trim(this.txtCompanyName.Text).Length == 0)
                    {
                        Interaction.MsgBox("Company Name is required!", MsgBoxStyle.OkOnly, null);
                        this.txtCompanyName.Focus();
                        return;
                    }
                }
                else
                {
                    this.txtCompanyName.Text = string.Empty;
                }
                if (this.optListenByIP.Checked && Operators.CompareString(this.cboListenIP.Text, "", false) == 0 | Operators.CompareString(this.cboListenIP.Text, "0.0.0.0", false) == 0 | Operators.CompareString(this.cboListenIP.Text, "127.0.0.1", false) == 0) {
                    Interaction.MsgBox("Please select valid Binding IP Address", MsgBoxStyle.OkOnly, null);
                    this.cboListenIP.Focus();
                    return;
                }
                // The log path is checked only when central logging is on; it must already exist
                // as a directory.
                if (this.chkLog.Checked & !Directory.Exists(this.txtLogPath.Text)) {
                    Interaction.MsgBox("Please provide a valid Path", MsgBoxStyle.OkOnly, null);
                    this.txtLogPath.Focus();
                    return;
                }
                if ((Strings.Trim(this.txtOMRegID.Text).Length > 0 & Strings.Trim(this.txtCompanyName.Text).Length > 0))
                {
                    // The key is checked against the company name; both must be non-empty to reach
                    // this check.
                    if (!new KeyValidation().IsOMRegistrationValid(this.txtCompanyName.Text, this.txtOMRegID.Text))
                    {
                        Interaction.MsgBox("Invalid VeldaLor Server Registration Key!", MsgBoxStyle.OkOnly, null);
                        this.txtOMRegID.Focus();
                        return;
                    }
                }
                if (this.optListenByIP.Checked) {
                    ConfigOpt.SetOption("IP", this.cboListenIP.Text);
                }else {
                    ConfigOpt.SetOption("IP", string.Empty);
                }
                if (this.optLite.Checked) {
                    ConfigOpt.SetOption("Mode", "L");
                }else {
                    ConfigOpt.SetOption("Mode", "C");
                }
                ConfigOpt.SetOption("CompanyName", modSettingEnc.EncryptStr(this.txtCompanyName.Text, "OM"));
                ConfigOpt.SetOption("OMRegID", modSettingEnc.EncryptStr(this.txtOMRegID.Text, "OM"));
                ConfigOpt.SetOption("ChatLog", Conversions.ToString(this.chkLog.Checked));
                ConfigOpt.SetOption("ChatLogPath", this.txtLogPath.Text);
                ConfigOpt.Store();
                this.RestartLSservice();
            }
            catch (Exception ex) {
                Interaction.MsgBox(ex.Message, MsgBoxStyle.Critical, null);
            }
        }

        /// <summary>
        /// Handles the Click event of the btnLSReset control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnLSReset_Click(object sender, EventArgs e) {
            this.tsbRefresh_Click(null, null);
        }

        /// <summary>
        /// Handles the Click event of the btnCSReset control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnCSReset_Click(object sender, EventArgs e) {
            this.tsbRefresh_Click(null, null);
        }

        /// <summary>
        /// Handles the CheckedChanged event of the chkEncryption control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void chkEncryption_CheckedChanged(object sender, EventArgs e) {
            this.gbEncrypt.Enabled = this.chkEncryption.Checked;
        }

        /// <summary>
        /// Handles the CheckedChanged event of the chkProxy control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void chkProxy_CheckedChanged(object sender, EventArgs e) {
            this.gbProxy.Enabled = this.chkProxy.Checked;
        }

        /// <summary>
        /// Handles the CheckedChanged event of the optCustomKey control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void optCustomKey_CheckedChanged(object sender, EventArgs e) {
            this.txtCustomKey.Enabled = this.optCustomKey.Checked;
        }

        /// <summary>
        /// Handles the CheckedChanged event of the chkLog control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void chkLog_CheckedChanged(object sender, EventArgs e) {
            this.txtLogPath.Enabled = this.chkLog.Checked;
            this.btnLogBrowse.Enabled = this.chkLog.Checked;
        }

        /// <summary>
        /// Handles the CheckedChanged event of the optCentral control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void optCentral_CheckedChanged(object sender, EventArgs e) {
            this.chkLog.Enabled = this.optCentral.Checked;
            // optCentral and optLite share one radio group; unchecking Central fires this too, so
            // logging is cleared from either handler.
            if (this.optLite.Checked) {
                this.chkLog.Checked = false;
            }
        }

        /// <summary>
        /// Handles the CheckedChanged event of the optLite control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void optLite_CheckedChanged(object sender, EventArgs e) {
            this.chkLog.Enabled = !this.optLite.Checked;
            if (this.optLite.Checked) {
                this.chkLog.Checked = false;
            }
        }

        /// <summary>
        /// Handles the Click event of the btnLogBrowse control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnLogBrowse_Click(object sender, EventArgs e) {
            FolderBrowserDialog dlg = new FolderBrowserDialog();
            dlg.RootFolder = Environment.SpecialFolder.Desktop;
            if (Operators.CompareString(this.txtLogPath.Text, "", false) != 0) {
                dlg.SelectedPath = this.txtLogPath.Text;
            }
            dlg.Description = "Select the directory to write Log";
            if (dlg.ShowDialog() == DialogResult.OK) {
                this.txtLogPath.Text = dlg.SelectedPath;
            }
            dlg = null;
        }
        
        /// <summary>
        /// Handles the CheckedChanged event of the optListenByIP control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void optListenByIP_CheckedChanged(object sender, EventArgs e) {
            this.cboListenIP.Enabled = this.optListenByIP.Checked;
        }

        /// <summary>
        /// Handles the LinkClicked event of the LinkLabel1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.LinkLabelLinkClickedEventArgs"/> instance containing the event data.</param>
        private void LinkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
            System.Diagnostics.Process.Start("http://www.vendor.example/corporate.aspx");
        }
        #endregion
    }
}
