namespace TorsaVo {
    public partial class Main {
        private System.ComponentModel.IContainer components;

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing) {
            try {
                if (disposing && components != null) {
                    components.Dispose();
                }
            }
            finally {
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Main));
            this.StatusStrip = new System.Windows.Forms.StatusStrip();
            this.ToolStripStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.tStrip = new System.Windows.Forms.ToolStrip();
            this.FoldersToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator7 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbRefresh = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbRun = new System.Windows.Forms.ToolStripButton();
            this.tsbStop = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.ListViewToolStripButton = new System.Windows.Forms.ToolStripDropDownButton();
            this.ListToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.DetailsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.LargeIconsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.SmallIconsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.TileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.ToolStripLSStatus = new System.Windows.Forms.ToolStripLabel();
            this.ToolStripSeparator5 = new System.Windows.Forms.ToolStripSeparator();
            this.ToolStripCSStatus = new System.Windows.Forms.ToolStripLabel();
            this.MenuStrip = new System.Windows.Forms.MenuStrip();
            this.FileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ExitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ViewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolBarToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.StatusBarToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.FoldersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.HelpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ContentsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.IndexToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.SearchToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripSeparator6 = new System.Windows.Forms.ToolStripSeparator();
            this.AboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.ToolStripContainer = new System.Windows.Forms.ToolStripContainer();
            this.SplitContainer = new System.Windows.Forms.SplitContainer();
            this.Panel1 = new System.Windows.Forms.Panel();
            this.lblBtnChatServer = new System.Windows.Forms.Label();
            this.btnChatServer = new System.Windows.Forms.PictureBox();
            this.lblBtnServices = new System.Windows.Forms.Label();
            this.btnServices = new System.Windows.Forms.PictureBox();
            this.lblBtnLinkServer = new System.Windows.Forms.Label();
            this.btnLinkServer = new System.Windows.Forms.PictureBox();
            this.pnlLS = new System.Windows.Forms.Panel();
            this.txtCompanyName = new System.Windows.Forms.TextBox();
            this.Label16 = new System.Windows.Forms.Label();
            this.txtOMRegID = new System.Windows.Forms.TextBox();
            this.Label3 = new System.Windows.Forms.Label();
            this.Label15 = new System.Windows.Forms.Label();
            this.Panel2 = new System.Windows.Forms.Panel();
            this.lblHostName = new System.Windows.Forms.Label();
            this.optListenByHostName = new System.Windows.Forms.RadioButton();
            this.optListenByIP = new System.Windows.Forms.RadioButton();
            this.cboListenIP = new System.Windows.Forms.ComboBox();
            this.btnLogBrowse = new System.Windows.Forms.Button();
            this.Label14 = new System.Windows.Forms.Label();
            this.txtLogPath = new System.Windows.Forms.TextBox();
            this.chkLog = new System.Windows.Forms.CheckBox();
            this.Label13 = new System.Windows.Forms.Label();
            this.Label4 = new System.Windows.Forms.Label();
            this.btnLSReset = new System.Windows.Forms.Button();
            this.btnLSSave = new System.Windows.Forms.Button();
            this.Label2 = new System.Windows.Forms.Label();
            this.optCentral = new System.Windows.Forms.RadioButton();
            this.Label1 = new System.Windows.Forms.Label();
            this.optLite = new System.Windows.Forms.RadioButton();
            this.lstView = new System.Windows.Forms.ListView();
            this.ListViewLargeImageList = new System.Windows.Forms.ImageList(this.components);
            this.ListViewSmallImageList = new System.Windows.Forms.ImageList(this.components);
            this.pnlCS = new System.Windows.Forms.Panel();
            this.chkProxy = new System.Windows.Forms.CheckBox();
            this.gbProxy = new System.Windows.Forms.GroupBox();
            this.txtProxyPassword = new System.Windows.Forms.TextBox();
            this.Label11 = new System.Windows.Forms.Label();
            this.Label12 = new System.Windows.Forms.Label();
            this.txtProxyUser = new System.Windows.Forms.TextBox();
            this.txtProxyPort = new System.Windows.Forms.TextBox();
            this.Label10 = new System.Windows.Forms.Label();
            this.Label9 = new System.Windows.Forms.Label();
            this.txtProxyServer = new System.Windows.Forms.TextBox();
            this.chkEncryption = new System.Windows.Forms.CheckBox();
            this.gbEncrypt = new System.Windows.Forms.GroupBox();
            this.txtCustomKey = new System.Windows.Forms.TextBox();
            this.optCustomKey = new System.Windows.Forms.RadioButton();
            this.optSystemKey = new System.Windows.Forms.RadioButton();
            this.txtAccessKey = new System.Windows.Forms.TextBox();
            this.Label8 = new System.Windows.Forms.Label();
            this.txtChatServer = new System.Windows.Forms.TextBox();
            this.Label7 = new System.Windows.Forms.Label();
            this.LinkLabel1 = new System.Windows.Forms.LinkLabel();
            this.Label6 = new System.Windows.Forms.Label();
            this.chkCSConnect = new System.Windows.Forms.CheckBox();
            this.Label5 = new System.Windows.Forms.Label();
            this.btnCSReset = new System.Windows.Forms.Button();
            this.btnCSSave = new System.Windows.Forms.Button();
            this.cmsUser = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuUserNew = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuUserEdit = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuUserDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.cmsLS = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuLSNew = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuLsEdit = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuLsDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.cmsGroup = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuGroupNew = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuGroupEdit = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripSeparator9 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuGroupDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.cmsServices = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuServiceStart = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuServiceStop = new System.Windows.Forms.ToolStripMenuItem();
            this.ToolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuServiceProperties = new System.Windows.Forms.ToolStripMenuItem();
            this.StatusStrip.SuspendLayout();
            this.tStrip.SuspendLayout();
            this.MenuStrip.SuspendLayout();
            this.ToolStripContainer.BottomToolStripPanel.SuspendLayout();
            this.ToolStripContainer.ContentPanel.SuspendLayout();
            this.ToolStripContainer.TopToolStripPanel.SuspendLayout();
            this.ToolStripContainer.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer)).BeginInit();
            this.SplitContainer.Panel1.SuspendLayout();
            this.SplitContainer.Panel2.SuspendLayout();
            this.SplitContainer.SuspendLayout();
            this.Panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.btnChatServer)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.btnServices)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.btnLinkServer)).BeginInit();
            this.pnlLS.SuspendLayout();
            this.Panel2.SuspendLayout();
            this.pnlCS.SuspendLayout();
            this.gbProxy.SuspendLayout();
            this.gbEncrypt.SuspendLayout();
            this.cmsUser.SuspendLayout();
            this.cmsLS.SuspendLayout();
            this.cmsGroup.SuspendLayout();
            this.cmsServices.SuspendLayout();
            this.SuspendLayout();
            // 
            // StatusStrip
            // 
            this.StatusStrip.Dock = System.Windows.Forms.DockStyle.None;
            this.StatusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ToolStripStatusLabel });
            this.StatusStrip.Location = new System.Drawing.Point(0, 0);
            this.StatusStrip.Name = "StatusStrip";
            this.StatusStrip.Size = new System.Drawing.Size(768, 22);
            this.StatusStrip.TabIndex = 6;
            this.StatusStrip.Text = "StatusStrip";
            // 
            // ToolStripStatusLabel
            // 
            this.ToolStripStatusLabel.Name = "ToolStripStatusLabel";
            this.ToolStripStatusLabel.Size = new System.Drawing.Size(0, 17);
            // 
            // tStrip
            // 
            this.tStrip.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.tStrip.Dock = System.Windows.Forms.DockStyle.None;
            this.tStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.FoldersToolStripButton, this.ToolStripSeparator7, this.tsbRefresh, this.ToolStripSeparator2, this.tsbRun, this.tsbStop, this.ToolStripSeparator1, this.ListViewToolStripButton, this.ToolStripSeparator3, this.ToolStripLSStatus, this.ToolStripSeparator5, this.ToolStripCSStatus });
            this.tStrip.Location = new System.Drawing.Point(3, 24);
            this.tStrip.Name = "tStrip";
            this.tStrip.Size = new System.Drawing.Size(249, 25);
            this.tStrip.TabIndex = 0;
            this.tStrip.Text = "ToolStrip1";
            // 
            // FoldersToolStripButton
            // 
            this.FoldersToolStripButton.Click += new System.EventHandler(this.FoldersToolStripButton_Click);
            this.FoldersToolStripButton.Checked = true;
            this.FoldersToolStripButton.CheckState = System.Windows.Forms.CheckState.Checked;
            this.FoldersToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("FoldersToolStripButton.Image")));
            this.FoldersToolStripButton.ImageTransparentColor = System.Drawing.Color.Black;
            this.FoldersToolStripButton.Name = "FoldersToolStripButton";
            this.FoldersToolStripButton.Size = new System.Drawing.Size(66, 22);
            this.FoldersToolStripButton.Text = "Sidebar";
            this.FoldersToolStripButton.ToolTipText = "Toggle Sidebar View";
            // 
            // ToolStripSeparator7
            // 
            this.ToolStripSeparator7.Name = "ToolStripSeparator7";
            this.ToolStripSeparator7.Size = new System.Drawing.Size(6, 25);
            // 
            // tsbRefresh
            // 
            this.tsbRefresh.Click += new System.EventHandler(this.tsbRefresh_Click);
            this.tsbRefresh.Image = ((System.Drawing.Image)(resources.GetObject("tsbRefresh.Image")));
            this.tsbRefresh.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbRefresh.Name = "tsbRefresh";
            this.tsbRefresh.Size = new System.Drawing.Size(66, 22);
            this.tsbRefresh.Text = "Refresh";
            // 
            // ToolStripSeparator2
            // 
            this.ToolStripSeparator2.Name = "ToolStripSeparator2";
            this.ToolStripSeparator2.Size = new System.Drawing.Size(6, 25);
            // 
            // tsbRun
            // 
            this.tsbRun.Click += new System.EventHandler(this.tsbRun_Click);
            this.tsbRun.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbRun.Enabled = false;
            this.tsbRun.Image = ((System.Drawing.Image)(resources.GetObject("tsbRun.Image")));
            this.tsbRun.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbRun.Name = "tsbRun";
            this.tsbRun.Size = new System.Drawing.Size(23, 22);
            this.tsbRun.Text = "Start Service";
            // 
            // tsbStop
            // 
            this.tsbStop.Click += new System.EventHandler(this.tsbStop_Click);
            this.tsbStop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbStop.Enabled = false;
            this.tsbStop.Image = ((System.Drawing.Image)(resources.GetObject("tsbStop.Image")));
            this.tsbStop.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbStop.Name = "tsbStop";
            this.tsbStop.Size = new System.Drawing.Size(23, 22);
            this.tsbStop.Text = "Stop Service";
            // 
            // ToolStripSeparator1
            // 
            this.ToolStripSeparator1.Name = "ToolStripSeparator1";
            this.ToolStripSeparator1.Size = new System.Drawing.Size(6, 25);
            // 
            // ListViewToolStripButton
            // 
            this.ListViewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.ListViewToolStripButton.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ListToolStripMenuItem, this.DetailsToolStripMenuItem, this.LargeIconsToolStripMenuItem, this.SmallIconsToolStripMenuItem, this.TileToolStripMenuItem });
            this.ListViewToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("ListViewToolStripButton.Image")));
            this.ListViewToolStripButton.ImageTransparentColor = System.Drawing.Color.Black;
            this.ListViewToolStripButton.Name = "ListViewToolStripButton";
            this.ListViewToolStripButton.Size = new System.Drawing.Size(29, 22);
            this.ListViewToolStripButton.Text = "Views";
            // 
            // ListToolStripMenuItem
            // 
            this.ListToolStripMenuItem.Click += new System.EventHandler(this.ListToolStripMenuItem_Click);
            this.ListToolStripMenuItem.Name = "ListToolStripMenuItem";
            this.ListToolStripMenuItem.Size = new System.Drawing.Size(134, 22);
            this.ListToolStripMenuItem.Text = "List";
            // 
            // DetailsToolStripMenuItem
            // 
            this.DetailsToolStripMenuItem.Click += new System.EventHandler(this.DetailsToolStripMenuItem_Click);
            this.DetailsToolStripMenuItem.Checked = true;
            this.DetailsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
            this.DetailsToolStripMenuItem.Name = "DetailsToolStripMenuItem";
            this.DetailsToolStripMenuItem.Size = new System.Drawing.Size(134, 22);
            this.DetailsToolStripMenuItem.Text = "Details";
            // 
            // LargeIconsToolStripMenuItem
            // 
            this.LargeIconsToolStripMenuItem.Click += new System.EventHandler(this.LargeIconsToolStripMenuItem_Click);
            this.LargeIconsToolStripMenuItem.Name = "LargeIconsToolStripMenuItem";
            this.LargeIconsToolStripMenuItem.Size = new System.Drawing.Size(134, 22);
            this.LargeIconsToolStripMenuItem.Text = "Large Icons";
            // 
            // SmallIconsToolStripMenuItem
            // 
            this.SmallIconsToolStripMenuItem.Click += new System.EventHandler(this.SmallIconsToolStripMenuItem_Click);
            this.SmallIconsToolStripMenuItem.Name = "SmallIconsToolStripMenuItem";
            this.SmallIconsToolStripMenuItem.Size = new System.Drawing.Size(134, 22);
            this.SmallIconsToolStripMenuItem.Text = "Small Icons";
            // 
            // TileToolStripMenuItem
            // 
            this.TileToolStripMenuItem.Click += new System.EventHandler(this.TileToolStripMenuItem_Click);
            this.TileToolStripMenuItem.Name = "TileToolStripMenuItem";
            this.TileToolStripMenuItem.Size = new System.Drawing.Size(134, 22);
            this.TileToolStripMenuItem.Text = "Tile";
            // 
            // ToolStripSeparator3
            // 
            this.ToolStripSeparator3.Name = "ToolStripSeparator3";
            this.ToolStripSeparator3.Size = new System.Drawing.Size(6, 25);
            // 
            // ToolStripLSStatus
            // 
            this.ToolStripLSStatus.BackColor = System.Drawing.Color.FromArgb(255, 255, 192);
            this.ToolStripLSStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.ToolStripLSStatus.Name = "ToolStripLSStatus";
            this.ToolStripLSStatus.Size = new System.Drawing.Size(0, 22);
            // 
            // ToolStripSeparator5
            // 
            this.ToolStripSeparator5.Name = "ToolStripSeparator5";
            this.ToolStripSeparator5.Size = new System.Drawing.Size(6, 25);
            // 
            // ToolStripCSStatus
            // 
            this.ToolStripCSStatus.Name = "ToolStripCSStatus";
            this.ToolStripCSStatus.Size = new System.Drawing.Size(0, 22);
            // 
            // MenuStrip
            // 
            this.MenuStrip.Dock = System.Windows.Forms.DockStyle.None;
            this.MenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.FileToolStripMenuItem, this.ViewToolStripMenuItem, this.HelpToolStripMenuItem });
            this.MenuStrip.Location = new System.Drawing.Point(0, 0);
            this.MenuStrip.Name = "MenuStrip";
            this.MenuStrip.Size = new System.Drawing.Size(768, 24);
            this.MenuStrip.TabIndex = 0;
            this.MenuStrip.Text = "MenuStrip1";
            // 
            // FileToolStripMenuItem
            // 
            this.FileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ExitToolStripMenuItem });
            this.FileToolStripMenuItem.Name = "FileToolStripMenuItem";
            this.FileToolStripMenuItem.Size = new System.Drawing.Size(37, 20);
            this.FileToolStripMenuItem.Text = "&File";
            // 
            // ExitToolStripMenuItem
            // 
            this.ExitToolStripMenuItem.Click += new System.EventHandler(this.ExitToolStripMenuItem_Click);
            this.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem";
            this.ExitToolStripMenuItem.Size = new System.Drawing.Size(92, 22);
            this.ExitToolStripMenuItem.Text = "E&xit";
            // 
            // ViewToolStripMenuItem
            // 
            this.ViewToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ToolBarToolStripMenuItem, this.StatusBarToolStripMenuItem, this.FoldersToolStripMenuItem });
            this.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem";
            this.ViewToolStripMenuItem.Size = new System.Drawing.Size(44, 20);
            this.ViewToolStripMenuItem.Text = "&View";
            // 
            // ToolBarToolStripMenuItem
            // 
            this.ToolBarToolStripMenuItem.Click += new System.EventHandler(this.ToolBarToolStripMenuItem_Click);
            this.ToolBarToolStripMenuItem.Checked = true;
            this.ToolBarToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
            this.ToolBarToolStripMenuItem.Name = "ToolBarToolStripMenuItem";
            this.ToolBarToolStripMenuItem.Size = new System.Drawing.Size(126, 22);
            this.ToolBarToolStripMenuItem.Text = "&Toolbar";
            // 
            // StatusBarToolStripMenuItem
            // 
            this.StatusBarToolStripMenuItem.Click += new System.EventHandler(this.StatusBarToolStripMenuItem_Click);
            this.StatusBarToolStripMenuItem.Checked = true;
            this.StatusBarToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
            this.StatusBarToolStripMenuItem.Name = "StatusBarToolStripMenuItem";
            this.StatusBarToolStripMenuItem.Size = new System.Drawing.Size(126, 22);
            this.StatusBarToolStripMenuItem.Text = "&Status Bar";
            // 
            // FoldersToolStripMenuItem
            // 
            this.FoldersToolStripMenuItem.Click += new System.EventHandler(this.FoldersToolStripMenuItem_Click);
            this.FoldersToolStripMenuItem.Checked = true;
            this.FoldersToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
            this.FoldersToolStripMenuItem.Name = "FoldersToolStripMenuItem";
            this.FoldersToolStripMenuItem.Size = new System.Drawing.Size(126, 22);
            this.FoldersToolStripMenuItem.Text = "Side&bar";
            // 
            // HelpToolStripMenuItem
            // 
            this.HelpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ContentsToolStripMenuItem, this.IndexToolStripMenuItem, this.SearchToolStripMenuItem, this.ToolStripSeparator6, this.AboutToolStripMenuItem });
            this.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem";
            this.HelpToolStripMenuItem.Size = new System.Drawing.Size(44, 20);
            this.HelpToolStripMenuItem.Text = "&Help";
            // 
            // ContentsToolStripMenuItem
            // 
            this.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem";
            this.ContentsToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.F1;
            this.ContentsToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.ContentsToolStripMenuItem.Text = "&Contents";
            // 
            // IndexToolStripMenuItem
            // 
            this.IndexToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("IndexToolStripMenuItem.Image")));
            this.IndexToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Black;
            this.IndexToolStripMenuItem.Name = "IndexToolStripMenuItem";
            this.IndexToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.IndexToolStripMenuItem.Text = "&Index";
            this.IndexToolStripMenuItem.Visible = false;
            // 
            // SearchToolStripMenuItem
            // 
            this.SearchToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("SearchToolStripMenuItem.Image")));
            this.SearchToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Black;
            this.SearchToolStripMenuItem.Name = "SearchToolStripMenuItem";
            this.SearchToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.SearchToolStripMenuItem.Text = "&Search";
            this.SearchToolStripMenuItem.Visible = false;
            // 
            // ToolStripSeparator6
            // 
            this.ToolStripSeparator6.Name = "ToolStripSeparator6";
            this.ToolStripSeparator6.Size = new System.Drawing.Size(165, 6);
            this.ToolStripSeparator6.Visible = false;
            // 
            // AboutToolStripMenuItem
            // 
            this.AboutToolStripMenuItem.Click += new System.EventHandler(this.AboutToolStripMenuItem_Click);
            this.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem";
            this.AboutToolStripMenuItem.Size = new System.Drawing.Size(168, 22);
            this.AboutToolStripMenuItem.Text = "&About ...";
            // 
            // ToolStripContainer
            // 
            this.ToolStripContainer.BottomToolStripPanel.Controls.Add(this.StatusStrip);
            this.ToolStripContainer.ContentPanel.Controls.Add(this.SplitContainer);
            this.ToolStripContainer.ContentPanel.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.ToolStripContainer.ContentPanel.Size = new System.Drawing.Size(768, 513);
            this.ToolStripContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ToolStripContainer.Location = new System.Drawing.Point(0, 0);
            this.ToolStripContainer.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.ToolStripContainer.Name = "ToolStripContainer";
            this.ToolStripContainer.Size = new System.Drawing.Size(768, 584);
            this.ToolStripContainer.TabIndex = 7;
            this.ToolStripContainer.Text = "ToolStripContainer1";
            this.ToolStripContainer.TopToolStripPanel.Controls.Add(this.MenuStrip);
            this.ToolStripContainer.TopToolStripPanel.Controls.Add(this.tStrip);
            // 
            // SplitContainer
            // 
            this.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.SplitContainer.IsSplitterFixed = true;
            this.SplitContainer.Location = new System.Drawing.Point(0, 0);
            this.SplitContainer.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.SplitContainer.Name = "SplitContainer";
            this.SplitContainer.Panel1.Controls.Add(this.Panel1);
            this.SplitContainer.Panel2.Controls.Add(this.pnlLS);
            this.SplitContainer.Panel2.Controls.Add(this.lstView);
            this.SplitContainer.Panel2.Controls.Add(this.pnlCS);
            this.SplitContainer.Size = new System.Drawing.Size(768, 513);
            this.SplitContainer.SplitterDistance = 114;
            this.SplitContainer.TabIndex = 0;
            this.SplitContainer.TabStop = false;
            this.SplitContainer.Text = "SplitContainer1";
            // 
            // Panel1
            // 
            this.Panel1.BackColor = System.Drawing.Color.FromArgb(255, 255, 192);
            this.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.Panel1.Controls.Add(this.lblBtnChatServer);
            this.Panel1.Controls.Add(this.btnChatServer);
            this.Panel1.Controls.Add(this.lblBtnServices);
            this.Panel1.Controls.Add(this.btnServices);
            this.Panel1.Controls.Add(this.lblBtnLinkServer);
            this.Panel1.Controls.Add(this.btnLinkServer);
            this.Panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Panel1.Location = new System.Drawing.Point(0, 0);
            this.Panel1.Name = "Panel1";
            this.Panel1.Size = new System.Drawing.Size(114, 513);
            this.Panel1.TabIndex = 1;
            // 
            // lblBtnChatServer
            // 
            this.lblBtnChatServer.ForeColor = System.Drawing.Color.Black;
            this.lblBtnChatServer.Location = new System.Drawing.Point(15, 324);
            this.lblBtnChatServer.Name = "lblBtnChatServer";
            this.lblBtnChatServer.Size = new System.Drawing.Size(85, 33);
            this.lblBtnChatServer.TabIndex = 13;
            this.lblBtnChatServer.Text = "Chat Server Connection";
            this.lblBtnChatServer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnChatServer
            // 
            this.btnChatServer.Click += new System.EventHandler(this.btnChatServer_Click);
            this.btnChatServer.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnChatServer.Image = ((System.Drawing.Image)(resources.GetObject("btnChatServer.Image")));
            this.btnChatServer.Location = new System.Drawing.Point(25, 257);
            this.btnChatServer.Name = "btnChatServer";
            this.btnChatServer.Size = new System.Drawing.Size(64, 64);
            this.btnChatServer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.btnChatServer.TabIndex = 12;
            this.btnChatServer.TabStop = false;
            // 
            // lblBtnServices
            // 
            this.lblBtnServices.AutoSize = true;
            this.lblBtnServices.ForeColor = System.Drawing.Color.Black;
            this.lblBtnServices.Location = new System.Drawing.Point(31, 82);
            this.lblBtnServices.Name = "lblBtnServices";
            this.lblBtnServices.Size = new System.Drawing.Size(53, 15);
            this.lblBtnServices.TabIndex = 11;
            this.lblBtnServices.Text = "Services";
            // 
            // btnServices
            // 
            this.btnServices.Click += new System.EventHandler(this.btnServices_Click);
            this.btnServices.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnServices.Image = ((System.Drawing.Image)(resources.GetObject("btnServices.Image")));
            this.btnServices.Location = new System.Drawing.Point(25, 15);
            this.btnServices.Name = "btnServices";
            this.btnServices.Size = new System.Drawing.Size(64, 64);
            this.btnServices.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.btnServices.TabIndex = 10;
            this.btnServices.TabStop = false;
            // 
            // lblBtnLinkServer
            // 
            this.lblBtnLinkServer.ForeColor = System.Drawing.Color.Black;
            this.lblBtnLinkServer.Location = new System.Drawing.Point(14, 191);
            this.lblBtnLinkServer.Name = "lblBtnLinkServer";
            this.lblBtnLinkServer.Size = new System.Drawing.Size(86, 46);
            this.lblBtnLinkServer.TabIndex = 9;
            this.lblBtnLinkServer.Text = "VeldaLor Server Configuration";
            this.lblBtnLinkServer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnLinkServer
            // 
            this.btnLinkServer.Click += new System.EventHandler(this.btnLinkServer_Click);
            this.btnLinkServer.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnLinkServer.Image = ((System.Drawing.Image)(resources.GetObject("btnLinkServer.Image")));
            this.btnLinkServer.Location = new System.Drawing.Point(25, 124);
            this.btnLinkServer.Name = "btnLinkServer";
            this.btnLinkServer.Size = new System.Drawing.Size(64, 64);
            this.btnLinkServer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.btnLinkServer.TabIndex = 8;
            this.btnLinkServer.TabStop = false;
            // 
            // pnlLS
            // 
            this.pnlLS.BackColor = System.Drawing.Color.White;
            this.pnlLS.Controls.Add(this.txtCompanyName);
            this.pnlLS.Controls.Add(this.Label16);
            this.pnlLS.Controls.Add(this.txtOMRegID);
            this.pnlLS.Controls.Add(this.Label3);
            this.pnlLS.Controls.Add(this.Label15);
            this.pnlLS.Controls.Add(this.Panel2);
            this.pnlLS.Controls.Add(this.btnLogBrowse);
            this.pnlLS.Controls.Add(this.Label14);
            this.pnlLS.Controls.Add(this.txtLogPath);
            this.pnlLS.Controls.Add(this.chkLog);
            this.pnlLS.Controls.Add(this.Label13);
            this.pnlLS.Controls.Add(this.Label4);
            this.pnlLS.Controls.Add(this.btnLSReset);
            this.pnlLS.Controls.Add(this.btnLSSave);
            this.pnlLS.Controls.Add(this.Label2);
            this.pnlLS.Controls.Add(this.optCentral);
            this.pnlLS.Controls.Add(this.Label1);
            this.pnlLS.Controls.Add(this.optLite);
            this.pnlLS.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlLS.Location = new System.Drawing.Point(0, 0);
            this.pnlLS.Name = "pnlLS";
            this.pnlLS.Size = new System.Drawing.Size(650, 513);
            this.pnlLS.TabIndex = 1;
            this.pnlLS.Visible = false;
            // 
            // txtCompanyName
            // 
            this.txtCompanyName.Location = new System.Drawing.Point(276, 47);
            this.txtCompanyName.MaxLength = 100;
            this.txtCompanyName.Name = "txtCompanyName";
            this.txtCompanyName.Size = new System.Drawing.Size(259, 21);
            this.txtCompanyName.TabIndex = 1;
            // 
            // Label16
            // 
            this.Label16.AutoSize = true;
            this.Label16.Location = new System.Drawing.Point(61, 50);
            this.Label16.Name = "Label16";
            this.Label16.Size = new System.Drawing.Size(99, 15);
            this.Label16.TabIndex = 25;
            this.Label16.Text = "Company Name:";
            // 
            // txtOMRegID
            // 
            this.txtOMRegID.Location = new System.Drawing.Point(276, 77);
            this.txtOMRegID.MaxLength = 50;
            this.txtOMRegID.Name = "txtOMRegID";
            this.txtOMRegID.Size = new System.Drawing.Size(259, 21);
            this.txtOMRegID.TabIndex = 2;
            // 
            // Label3
            // 
            this.Label3.AutoSize = true;
            this.Label3.Location = new System.Drawing.Point(60, 78);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(165, 15);
            this.Label3.TabIndex = 23;
            this.Label3.Text = "VeldaLor Registration ID:";
            // 
            // Label15
            // 
            this.Label15.AutoSize = true;
            this.Label15.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Label15.Location = new System.Drawing.Point(22, 17);
            this.Label15.Name = "Label15";
            this.Label15.Size = new System.Drawing.Size(369, 25);
            this.Label15.TabIndex = 22;
            this.Label15.Text = "VeldaLor Server Configuration";
            // 
            // Panel2
            // 
            this.Panel2.Controls.Add(this.lblHostName);
            this.Panel2.Controls.Add(this.optListenByHostName);
            this.Panel2.Controls.Add(this.optListenByIP);
            this.Panel2.Controls.Add(this.cboListenIP);
            this.Panel2.Location = new System.Drawing.Point(64, 364);
            this.Panel2.Name = "Panel2";
            this.Panel2.Size = new System.Drawing.Size(575, 84);
            this.Panel2.TabIndex = 17;
            // 
            // lblHostName
            // 
            this.lblHostName.AutoSize = true;
            this.lblHostName.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblHostName.Location = new System.Drawing.Point(261, 52);
            this.lblHostName.Name = "lblHostName";
            this.lblHostName.Size = new System.Drawing.Size(0, 15);
            this.lblHostName.TabIndex = 19;
            // 
            // optListenByHostName
            // 
            this.optListenByHostName.AutoSize = true;
            this.optListenByHostName.Location = new System.Drawing.Point(5, 50);
            this.optListenByHostName.Name = "optListenByHostName";
            this.optListenByHostName.Size = new System.Drawing.Size(254, 19);
            this.optListenByHostName.TabIndex = 10;
            this.optListenByHostName.Text = "Listen at default IP Address for Host Name";
            this.optListenByHostName.UseVisualStyleBackColor = true;
            // 
            // optListenByIP
            // 
            this.optListenByIP.CheckedChanged += new System.EventHandler(this.optListenByIP_CheckedChanged);
            this.optListenByIP.AutoSize = true;
            this.optListenByIP.Checked = true;
            this.optListenByIP.Location = new System.Drawing.Point(5, 10);
            this.optListenByIP.Name = "optListenByIP";
            this.optListenByIP.Size = new System.Drawing.Size(132, 19);
            this.optListenByIP.TabIndex = 8;
            this.optListenByIP.TabStop = true;
            this.optListenByIP.Text = "Listen at IP Address";
            this.optListenByIP.UseVisualStyleBackColor = true;
            // 
            // cboListenIP
            // 
            this.cboListenIP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboListenIP.FormattingEnabled = true;
            this.cboListenIP.Location = new System.Drawing.Point(140, 9);
            this.cboListenIP.Name = "cboListenIP";
            this.cboListenIP.Size = new System.Drawing.Size(150, 23);
            this.cboListenIP.TabIndex = 9;
            // 
            // btnLogBrowse
            // 
            this.btnLogBrowse.Click += new System.EventHandler(this.btnLogBrowse_Click);
            this.btnLogBrowse.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnLogBrowse.Enabled = false;
            this.btnLogBrowse.Location = new System.Drawing.Point(508, 217);
            this.btnLogBrowse.Name = "btnLogBrowse";
            this.btnLogBrowse.Size = new System.Drawing.Size(26, 22);
            this.btnLogBrowse.TabIndex = 6;
            this.btnLogBrowse.Text = "...";
            this.btnLogBrowse.UseVisualStyleBackColor = false;
            // 
            // Label14
            // 
            this.Label14.AutoSize = true;
            this.Label14.Location = new System.Drawing.Point(240, 220);
            this.Label14.Name = "Label14";
            this.Label14.Size = new System.Drawing.Size(35, 15);
            this.Label14.TabIndex = 12;
            this.Label14.Text = "Path:";
            // 
            // txtLogPath
            // 
            this.txtLogPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtLogPath.Enabled = false;
            this.txtLogPath.Location = new System.Drawing.Point(275, 218);
            this.txtLogPath.Name = "txtLogPath";
            this.txtLogPath.Size = new System.Drawing.Size(231, 21);
            this.txtLogPath.TabIndex = 5;
            // 
            // chkLog
            // 
            this.chkLog.CheckedChanged += new System.EventHandler(this.chkLog_CheckedChanged);
            this.chkLog.AutoSize = true;
            this.chkLog.Enabled = false;
            this.chkLog.Location = new System.Drawing.Point(78, 219);
            this.chkLog.Name = "chkLog";
            this.chkLog.Size = new System.Drawing.Size(158, 19);
            this.chkLog.TabIndex = 4;
            this.chkLog.Text = "Centralized Log Storage";
            this.chkLog.UseVisualStyleBackColor = true;
            // 
            // Label13
            // 
            this.Label13.AutoSize = true;
            this.Label13.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Label13.Location = new System.Drawing.Point(22, 336);
            this.Label13.Name = "Label13";
            this.Label13.Size = new System.Drawing.Size(152, 25);
            this.Label13.TabIndex = 9;
            this.Label13.Text = "Server Listen";
            // 
            // Label4
            // 
            this.Label4.AutoSize = true;
            this.Label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Label4.Location = new System.Drawing.Point(22, 113);
            this.Label4.Name = "Label4";
            this.Label4.Size = new System.Drawing.Size(146, 25);
            this.Label4.TabIndex = 8;
            this.Label4.Text = "Server Mode";
            // 
            // btnLSReset
            // 
            this.btnLSReset.Click += new System.EventHandler(this.btnLSReset_Click);
            this.btnLSReset.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnLSReset.Location = new System.Drawing.Point(251, 465);
            this.btnLSReset.Name = "btnLSReset";
            this.btnLSReset.Size = new System.Drawing.Size(82, 24);
            this.btnLSReset.TabIndex = 12;
            this.btnLSReset.Text = "Reset";
            this.btnLSReset.UseVisualStyleBackColor = false;
            // 
            // btnLSSave
            // 
            this.btnLSSave.Click += new System.EventHandler(this.btnLSSave_Click);
            this.btnLSSave.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnLSSave.Location = new System.Drawing.Point(72, 465);
            this.btnLSSave.Name = "btnLSSave";
            this.btnLSSave.Size = new System.Drawing.Size(150, 24);
            this.btnLSSave.TabIndex = 11;
            this.btnLSSave.Text = "Save && Restart Server";
            this.btnLSSave.UseVisualStyleBackColor = false;
            // 
            // Label2
            // 
            this.Label2.ForeColor = System.Drawing.Color.Gray;
            this.Label2.Location = new System.Drawing.Point(75, 167);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(466, 55);
            this.Label2.TabIndex = 3;
            this.Label2.Text = resources.GetString("Label2.Text");
            // 
            // optCentral
            // 
            this.optCentral.CheckedChanged += new System.EventHandler(this.optCentral_CheckedChanged);
            this.optCentral.AutoSize = true;
            this.optCentral.Checked = true;
            this.optCentral.ForeColor = System.Drawing.Color.Black;
            this.optCentral.Location = new System.Drawing.Point(63, 145);
            this.optCentral.Name = "optCentral";
            this.optCentral.Size = new System.Drawing.Size(137, 19);
            this.optCentral.TabIndex = 3;
            this.optCentral.TabStop = true;
            this.optCentral.Text = "Central Server Mode";
            this.optCentral.UseVisualStyleBackColor = false;
            // 
            // Label1
            // 
            this.Label1.ForeColor = System.Drawing.Color.Gray;
            this.Label1.Location = new System.Drawing.Point(76, 269);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(456, 66);
            this.Label1.TabIndex = 1;
            this.Label1.Text = resources.GetString("Label1.Text");
            // 
            // optLite
            // 
            this.optLite.CheckedChanged += new System.EventHandler(this.optLite_CheckedChanged);
            this.optLite.AutoSize = true;
            this.optLite.ForeColor = System.Drawing.Color.Black;
            this.optLite.Location = new System.Drawing.Point(63, 247);
            this.optLite.Name = "optLite";
            this.optLite.Size = new System.Drawing.Size(118, 19);
            this.optLite.TabIndex = 7;
            this.optLite.Text = "Lite Server Mode";
            this.optLite.UseVisualStyleBackColor = false;
            // 
            // lstView
            // 
            this.lstView.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.lstView_ColumnClick);
            this.lstView.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.lstView_ItemSelectionChanged);
            this.lstView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lstView.FullRowSelect = true;
            this.lstView.LargeImageList = this.ListViewLargeImageList;
            this.lstView.Location = new System.Drawing.Point(0, 0);
            this.lstView.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.lstView.MultiSelect = false;
            this.lstView.Name = "lstView";
            this.lstView.Size = new System.Drawing.Size(650, 513);
            this.lstView.SmallImageList = this.ListViewSmallImageList;
            this.lstView.TabIndex = 0;
            this.lstView.UseCompatibleStateImageBehavior = false;
            this.lstView.View = System.Windows.Forms.View.Details;
            // 
            // ListViewLargeImageList
            // 
            this.ListViewLargeImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ListViewLargeImageList.ImageStream")));
            this.ListViewLargeImageList.TransparentColor = System.Drawing.Color.Transparent;
            this.ListViewLargeImageList.Images.SetKeyName(0, "GROUP");
            this.ListViewLargeImageList.Images.SetKeyName(1, "M");
            this.ListViewLargeImageList.Images.SetKeyName(2, "F");
            this.ListViewLargeImageList.Images.SetKeyName(3, "A");
            this.ListViewLargeImageList.Images.SetKeyName(4, "LS");
            this.ListViewLargeImageList.Images.SetKeyName(5, "SERVICE");
            this.ListViewLargeImageList.Images.SetKeyName(6, "SERVICE_S");
            // 
            // ListViewSmallImageList
            // 
            this.ListViewSmallImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ListViewSmallImageList.ImageStream")));
            this.ListViewSmallImageList.TransparentColor = System.Drawing.Color.Transparent;
            this.ListViewSmallImageList.Images.SetKeyName(0, "GROUP");
            this.ListViewSmallImageList.Images.SetKeyName(1, "M");
            this.ListViewSmallImageList.Images.SetKeyName(2, "F");
            this.ListViewSmallImageList.Images.SetKeyName(3, "A");
            this.ListViewSmallImageList.Images.SetKeyName(4, "LS");
            this.ListViewSmallImageList.Images.SetKeyName(5, "SERVICE");
            this.ListViewSmallImageList.Images.SetKeyName(6, "SERVICE_S");
            // 
            // pnlCS
            // 
            this.pnlCS.BackColor = System.Drawing.Color.White;
            this.pnlCS.Controls.Add(this.chkProxy);
            this.pnlCS.Controls.Add(this.gbProxy);
            this.pnlCS.Controls.Add(this.chkEncryption);
            this.pnlCS.Controls.Add(this.gbEncrypt);
            this.pnlCS.Controls.Add(this.txtAccessKey);
            this.pnlCS.Controls.Add(this.Label8);
            this.pnlCS.Controls.Add(this.txtChatServer);
            this.pnlCS.Controls.Add(this.Label7);
            this.pnlCS.Controls.Add(this.LinkLabel1);
            this.pnlCS.Controls.Add(this.Label6);
            this.pnlCS.Controls.Add(this.chkCSConnect);
            this.pnlCS.Controls.Add(this.Label5);
            this.pnlCS.Controls.Add(this.btnCSReset);
            this.pnlCS.Controls.Add(this.btnCSSave);
            this.pnlCS.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlCS.Location = new System.Drawing.Point(0, 0);
            this.pnlCS.Name = "pnlCS";
            this.pnlCS.Size = new System.Drawing.Size(650, 513);
            this.pnlCS.TabIndex = 10;
            this.pnlCS.Visible = false;
            // 
            // chkProxy
            // 
            this.chkProxy.CheckedChanged += new System.EventHandler(this.chkProxy_CheckedChanged);
            this.chkProxy.AutoSize = true;
            this.chkProxy.Location = new System.Drawing.Point(71, 281);
            this.chkProxy.Name = "chkProxy";
            this.chkProxy.Size = new System.Drawing.Size(124, 19);
            this.chkProxy.TabIndex = 18;
            this.chkProxy.Text = "Use Socks5 Proxy";
            this.chkProxy.UseVisualStyleBackColor = true;
            // 
            // gbProxy
            // 
            this.gbProxy.Controls.Add(this.txtProxyPassword);
            this.gbProxy.Controls.Add(this.Label11);
            this.gbProxy.Controls.Add(this.Label12);
            this.gbProxy.Controls.Add(this.txtProxyUser);
            this.gbProxy.Controls.Add(this.txtProxyPort);
            this.gbProxy.Controls.Add(this.Label10);
            this.gbProxy.Controls.Add(this.Label9);
            this.gbProxy.Controls.Add(this.txtProxyServer);
            this.gbProxy.Enabled = false;
            this.gbProxy.Location = new System.Drawing.Point(63, 284);
            this.gbProxy.Name = "gbProxy";
            this.gbProxy.Size = new System.Drawing.Size(425, 75);
            this.gbProxy.TabIndex = 19;
            this.gbProxy.TabStop = false;
            // 
            // txtProxyPassword
            // 
            this.txtProxyPassword.Location = new System.Drawing.Point(284, 48);
            this.txtProxyPassword.MaxLength = 30;
            this.txtProxyPassword.Name = "txtProxyPassword";
            this.txtProxyPassword.PasswordChar = '*';
            this.txtProxyPassword.Size = new System.Drawing.Size(128, 21);
            this.txtProxyPassword.TabIndex = 28;
            // 
            // Label11
            // 
            this.Label11.AutoSize = true;
            this.Label11.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.Label11.Location = new System.Drawing.Point(225, 51);
            this.Label11.Name = "Label11";
            this.Label11.Size = new System.Drawing.Size(61, 15);
            this.Label11.TabIndex = 27;
            this.Label11.Text = "Password";
            // 
            // Label12
            // 
            this.Label12.AutoSize = true;
            this.Label12.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.Label12.Location = new System.Drawing.Point(13, 51);
            this.Label12.Name = "Label12";
            this.Label12.Size = new System.Drawing.Size(33, 15);
            this.Label12.TabIndex = 26;
            this.Label12.Text = "User";
            // 
            // txtProxyUser
            // 
            this.txtProxyUser.Location = new System.Drawing.Point(94, 48);
            this.txtProxyUser.MaxLength = 50;
            this.txtProxyUser.Name = "txtProxyUser";
            this.txtProxyUser.Size = new System.Drawing.Size(128, 21);
            this.txtProxyUser.TabIndex = 25;
            // 
            // txtProxyPort
            // 
            this.txtProxyPort.Location = new System.Drawing.Point(284, 21);
            this.txtProxyPort.MaxLength = 10;
            this.txtProxyPort.Name = "txtProxyPort";
            this.txtProxyPort.Size = new System.Drawing.Size(49, 21);
            this.txtProxyPort.TabIndex = 24;
            // 
            // Label10
            // 
            this.Label10.AutoSize = true;
            this.Label10.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.Label10.Location = new System.Drawing.Point(249, 24);
            this.Label10.Name = "Label10";
            this.Label10.Size = new System.Drawing.Size(29, 15);
            this.Label10.TabIndex = 23;
            this.Label10.Text = "Port";
            // 
            // Label9
            // 
            this.Label9.AutoSize = true;
            this.Label9.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.Label9.Location = new System.Drawing.Point(13, 24);
            this.Label9.Name = "Label9";
            this.Label9.Size = new System.Drawing.Size(75, 15);
            this.Label9.TabIndex = 22;
            this.Label9.Text = "Proxy Server";
            // 
            // txtProxyServer
            // 
            this.txtProxyServer.Location = new System.Drawing.Point(94, 21);
            this.txtProxyServer.MaxLength = 50;
            this.txtProxyServer.Name = "txtProxyServer";
            this.txtProxyServer.Size = new System.Drawing.Size(128, 21);
            this.txtProxyServer.TabIndex = 21;
            // 
            // chkEncryption
            // 
            this.chkEncryption.CheckedChanged += new System.EventHandler(this.chkEncryption_CheckedChanged);
            this.chkEncryption.AutoSize = true;
            this.chkEncryption.Location = new System.Drawing.Point(71, 219);
            this.chkEncryption.Name = "chkEncryption";
            this.chkEncryption.Size = new System.Drawing.Size(102, 19);
            this.chkEncryption.TabIndex = 16;
            this.chkEncryption.Text = "Use Enryption";
            this.chkEncryption.UseVisualStyleBackColor = true;
            // 
            // gbEncrypt
            // 
            this.gbEncrypt.Controls.Add(this.txtCustomKey);
            this.gbEncrypt.Controls.Add(this.optCustomKey);
            this.gbEncrypt.Controls.Add(this.optSystemKey);
            this.gbEncrypt.Enabled = false;
            this.gbEncrypt.Location = new System.Drawing.Point(63, 222);
            this.gbEncrypt.Name = "gbEncrypt";
            this.gbEncrypt.Size = new System.Drawing.Size(425, 52);
            this.gbEncrypt.TabIndex = 17;
            this.gbEncrypt.TabStop = false;
            // 
            // txtCustomKey
            // 
            this.txtCustomKey.Enabled = false;
            this.txtCustomKey.Location = new System.Drawing.Point(284, 19);
            this.txtCustomKey.MaxLength = 10;
            this.txtCustomKey.Name = "txtCustomKey";
            this.txtCustomKey.PasswordChar = '*';
            this.txtCustomKey.Size = new System.Drawing.Size(109, 21);
            this.txtCustomKey.TabIndex = 21;
            // 
            // optCustomKey
            // 
            this.optCustomKey.CheckedChanged += new System.EventHandler(this.optCustomKey_CheckedChanged);
            this.optCustomKey.AutoSize = true;
            this.optCustomKey.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.optCustomKey.Location = new System.Drawing.Point(188, 19);
            this.optCustomKey.Name = "optCustomKey";
            this.optCustomKey.Size = new System.Drawing.Size(81, 17);
            this.optCustomKey.TabIndex = 20;
            this.optCustomKey.Text = "Custom Key";
            this.optCustomKey.UseVisualStyleBackColor = true;
            // 
            // optSystemKey
            // 
            this.optSystemKey.AutoSize = true;
            this.optSystemKey.Checked = true;
            this.optSystemKey.ForeColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.optSystemKey.Location = new System.Drawing.Point(69, 21);
            this.optSystemKey.Name = "optSystemKey";
            this.optSystemKey.Size = new System.Drawing.Size(80, 17);
            this.optSystemKey.TabIndex = 19;
            this.optSystemKey.TabStop = true;
            this.optSystemKey.Text = "System Key";
            this.optSystemKey.UseVisualStyleBackColor = true;
            // 
            // txtAccessKey
            // 
            this.txtAccessKey.Location = new System.Drawing.Point(132, 188);
            this.txtAccessKey.MaxLength = 50;
            this.txtAccessKey.Name = "txtAccessKey";
            this.txtAccessKey.Size = new System.Drawing.Size(187, 21);
            this.txtAccessKey.TabIndex = 15;
            // 
            // Label8
            // 
            this.Label8.AutoSize = true;
            this.Label8.Location = new System.Drawing.Point(60, 190);
            this.Label8.Name = "Label8";
            this.Label8.Size = new System.Drawing.Size(68, 15);
            this.Label8.TabIndex = 14;
            this.Label8.Text = "Access Key";
            // 
            // txtChatServer
            // 
            this.txtChatServer.Location = new System.Drawing.Point(132, 161);
            this.txtChatServer.MaxLength = 100;
            this.txtChatServer.Name = "txtChatServer";
            this.txtChatServer.Size = new System.Drawing.Size(187, 21);
            this.txtChatServer.TabIndex = 13;
            // 
            // Label7
            // 
            this.Label7.AutoSize = true;
            this.Label7.Location = new System.Drawing.Point(60, 163);
            this.Label7.Name = "Label7";
            this.Label7.Size = new System.Drawing.Size(42, 15);
            this.Label7.TabIndex = 12;
            this.Label7.Text = "Server";
            // 
            // LinkLabel1
            // 
            this.LinkLabel1.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LinkLabel1_LinkClicked);
            this.LinkLabel1.AutoSize = true;
            this.LinkLabel1.Location = new System.Drawing.Point(60, 135);
            this.LinkLabel1.Name = "LinkLabel1";
            this.LinkLabel1.Size = new System.Drawing.Size(77, 15);
            this.LinkLabel1.TabIndex = 11;
            this.LinkLabel1.TabStop = true;
            this.LinkLabel1.Text = "More Details";
            // 
            // Label6
            // 
            this.Label6.ForeColor = System.Drawing.Color.Gray;
            this.Label6.Location = new System.Drawing.Point(60, 75);
            this.Label6.Name = "Label6";
            this.Label6.Size = new System.Drawing.Size(557, 67);
            this.Label6.TabIndex = 10;
            this.Label6.Text = resources.GetString("Label6.Text");
            // 
            // chkCSConnect
            // 
            this.chkCSConnect.AutoSize = true;
            this.chkCSConnect.Location = new System.Drawing.Point(46, 58);
            this.chkCSConnect.Name = "chkCSConnect";
            this.chkCSConnect.Size = new System.Drawing.Size(224, 19);
            this.chkCSConnect.TabIndex = 9;
            this.chkCSConnect.Text = "Connect to VeldaLor Chat Server";
            this.chkCSConnect.UseVisualStyleBackColor = true;
            // 
            // Label5
            // 
            this.Label5.AutoSize = true;
            this.Label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Label5.Location = new System.Drawing.Point(22, 19);
            this.Label5.Name = "Label5";
            this.Label5.Size = new System.Drawing.Size(263, 25);
            this.Label5.TabIndex = 8;
            this.Label5.Text = "Chat Server Connection";
            // 
            // btnCSReset
            // 
            this.btnCSReset.Click += new System.EventHandler(this.btnCSReset_Click);
            this.btnCSReset.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnCSReset.Location = new System.Drawing.Point(237, 394);
            this.btnCSReset.Name = "btnCSReset";
            this.btnCSReset.Size = new System.Drawing.Size(82, 24);
            this.btnCSReset.TabIndex = 7;
            this.btnCSReset.Text = "Reset";
            this.btnCSReset.UseVisualStyleBackColor = false;
            // 
            // btnCSSave
            // 
            this.btnCSSave.Click += new System.EventHandler(this.btnCSSave_Click);
            this.btnCSSave.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnCSSave.Location = new System.Drawing.Point(58, 394);
            this.btnCSSave.Name = "btnCSSave";
            this.btnCSSave.Size = new System.Drawing.Size(150, 24);
            this.btnCSSave.TabIndex = 6;
            this.btnCSSave.Text = "Save && Restart Server";
            this.btnCSSave.UseVisualStyleBackColor = false;
            // 
            // cmsUser
            // 
            this.cmsUser.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuUserNew, this.mnuUserEdit, this.ToolStripMenuItem1, this.mnuUserDelete });
            this.cmsUser.Name = "cmsUser";
            this.cmsUser.Size = new System.Drawing.Size(131, 76);
            // 
            // mnuUserNew
            // 
            this.mnuUserNew.Name = "mnuUserNew";
            this.mnuUserNew.Size = new System.Drawing.Size(130, 22);
            this.mnuUserNew.Text = "New User";
            // 
            // mnuUserEdit
            // 
            this.mnuUserEdit.Name = "mnuUserEdit";
            this.mnuUserEdit.Size = new System.Drawing.Size(130, 22);
            this.mnuUserEdit.Text = "Edit User";
            // 
            // ToolStripMenuItem1
            // 
            this.ToolStripMenuItem1.Name = "ToolStripMenuItem1";
            this.ToolStripMenuItem1.Size = new System.Drawing.Size(127, 6);
            // 
            // mnuUserDelete
            // 
            this.mnuUserDelete.Name = "mnuUserDelete";
            this.mnuUserDelete.Size = new System.Drawing.Size(130, 22);
            this.mnuUserDelete.Text = "Delete User";
            // 
            // cmsLS
            // 
            this.cmsLS.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuLSNew, this.mnuLsEdit, this.ToolStripMenuItem2, this.mnuLsDelete });
            this.cmsLS.Name = "cmsLS";
            this.cmsLS.Size = new System.Drawing.Size(204, 76);
            // 
            // mnuLSNew
            // 
            this.mnuLSNew.Name = "mnuLSNew";
            this.mnuLSNew.Size = new System.Drawing.Size(203, 22);
            this.mnuLSNew.Text = "New VeldaLor Server Account";
            // 
            // mnuLsEdit
            // 
            this.mnuLsEdit.Name = "mnuLsEdit";
            this.mnuLsEdit.Size = new System.Drawing.Size(203, 22);
            this.mnuLsEdit.Text = "Edit VeldaLor Server Account";
            // 
            // ToolStripMenuItem2
            // 
            this.ToolStripMenuItem2.Name = "ToolStripMenuItem2";
            this.ToolStripMenuItem2.Size = new System.Drawing.Size(200, 6);
            // 
            // mnuLsDelete
            // 
            this.mnuLsDelete.Name = "mnuLsDelete";
            this.mnuLsDelete.Size = new System.Drawing.Size(203, 22);
            this.mnuLsDelete.Text = "Delete VeldaLor Server Account";
            // 
            // cmsGroup
            // 
            this.cmsGroup.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuGroupNew, this.mnuGroupEdit, this.ToolStripSeparator9, this.mnuGroupDelete });
            this.cmsGroup.Name = "cmsUser";
            this.cmsGroup.Size = new System.Drawing.Size(138, 76);
            // 
            // mnuGroupNew
            // 
            this.mnuGroupNew.Name = "mnuGroupNew";
            this.mnuGroupNew.Size = new System.Drawing.Size(137, 22);
            this.mnuGroupNew.Text = "&New Group";
            // 
            // mnuGroupEdit
            // 
            this.mnuGroupEdit.Name = "mnuGroupEdit";
            this.mnuGroupEdit.Size = new System.Drawing.Size(137, 22);
            this.mnuGroupEdit.Text = "&Edit Group";
            // 
            // ToolStripSeparator9
            // 
            this.ToolStripSeparator9.Name = "ToolStripSeparator9";
            this.ToolStripSeparator9.Size = new System.Drawing.Size(134, 6);
            // 
            // mnuGroupDelete
            // 
            this.mnuGroupDelete.Name = "mnuGroupDelete";
            this.mnuGroupDelete.Size = new System.Drawing.Size(137, 22);
            this.mnuGroupDelete.Text = "&Delete Group";
            // 
            // cmsServices
            // 
            this.cmsServices.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.mnuServiceStart, this.mnuServiceStop, this.ToolStripSeparator4, this.mnuServiceProperties });
            this.cmsServices.Name = "cmsUser";
            this.cmsServices.Size = new System.Drawing.Size(134, 76);
            // 
            // mnuServiceStart
            // 
            this.mnuServiceStart.Click += new System.EventHandler(this.mnuServiceStart_Click);
            this.mnuServiceStart.Name = "mnuServiceStart";
            this.mnuServiceStart.Size = new System.Drawing.Size(133, 22);
            this.mnuServiceStart.Text = "&Start";
            // 
            // mnuServiceStop
            // 
            this.mnuServiceStop.Click += new System.EventHandler(this.mnuServiceStop_Click);
            this.mnuServiceStop.Name = "mnuServiceStop";
            this.mnuServiceStop.Size = new System.Drawing.Size(133, 22);
            this.mnuServiceStop.Text = "St&op";
            // 
            // ToolStripSeparator4
            // 
            this.ToolStripSeparator4.Name = "ToolStripSeparator4";
            this.ToolStripSeparator4.Size = new System.Drawing.Size(130, 6);
            // 
            // mnuServiceProperties
            // 
            this.mnuServiceProperties.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.mnuServiceProperties.Name = "mnuServiceProperties";
            this.mnuServiceProperties.Size = new System.Drawing.Size(133, 22);
            this.mnuServiceProperties.Text = "P&roperties";
            // 
            // Main
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(768, 584);
            this.Controls.Add(this.ToolStripContainer);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.Name = "Main";
            this.Text = "VeldaLor - Server Manager";
            this.StatusStrip.ResumeLayout(false);
            this.StatusStrip.PerformLayout();
            this.tStrip.ResumeLayout(false);
            this.tStrip.PerformLayout();
            this.MenuStrip.ResumeLayout(false);
            this.MenuStrip.PerformLayout();
            this.ToolStripContainer.BottomToolStripPanel.ResumeLayout(false);
            this.ToolStripContainer.BottomToolStripPanel.PerformLayout();
            this.ToolStripContainer.ContentPanel.ResumeLayout(false);
            this.ToolStripContainer.TopToolStripPanel.ResumeLayout(false);
            this.ToolStripContainer.TopToolStripPanel.PerformLayout();
            this.ToolStripContainer.ResumeLayout(false);
            this.ToolStripContainer.PerformLayout();
            this.SplitContainer.Panel1.ResumeLayout(false);
            this.SplitContainer.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.SplitContainer)).EndInit();
            this.SplitContainer.ResumeLayout(false);
            this.Panel1.ResumeLayout(false);
            this.Panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.btnChatServer)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.btnServices)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.btnLinkServer)).EndInit();
            this.pnlLS.ResumeLayout(false);
            this.pnlLS.PerformLayout();
            this.Panel2.ResumeLayout(false);
            this.Panel2.PerformLayout();
            this.pnlCS.ResumeLayout(false);
            this.pnlCS.PerformLayout();
            this.gbProxy.ResumeLayout(false);
            this.gbProxy.PerformLayout();
            this.gbEncrypt.ResumeLayout(false);
            this.gbEncrypt.PerformLayout();
            this.cmsUser.ResumeLayout(false);
            this.cmsLS.ResumeLayout(false);
            this.cmsGroup.ResumeLayout(false);
            this.cmsServices.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        internal System.Windows.Forms.ToolStripContainer ToolStripContainer;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator7;
        internal System.Windows.Forms.ToolStrip tStrip;
        internal System.Windows.Forms.ToolStripButton FoldersToolStripButton;
        internal System.Windows.Forms.ToolStripDropDownButton ListViewToolStripButton;
        internal System.Windows.Forms.ToolStripMenuItem ListToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem DetailsToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem LargeIconsToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem SmallIconsToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem TileToolStripMenuItem;
        internal System.Windows.Forms.MenuStrip MenuStrip;
        internal System.Windows.Forms.ToolStripMenuItem FileToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem ExitToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem ViewToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem ToolBarToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem StatusBarToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem FoldersToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem HelpToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem ContentsToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem IndexToolStripMenuItem;
        internal System.Windows.Forms.ToolStripMenuItem SearchToolStripMenuItem;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator6;
        internal System.Windows.Forms.ToolStripMenuItem AboutToolStripMenuItem;
        internal System.Windows.Forms.SplitContainer SplitContainer;
        internal System.Windows.Forms.ListView lstView;
        internal System.Windows.Forms.StatusStrip StatusStrip;
        internal System.Windows.Forms.ToolStripStatusLabel ToolStripStatusLabel;
        internal System.Windows.Forms.ToolTip ToolTip;
        internal System.Windows.Forms.ImageList ListViewLargeImageList;
        internal System.Windows.Forms.ImageList ListViewSmallImageList;
        internal System.Windows.Forms.Panel Panel1;
        internal System.Windows.Forms.ContextMenuStrip cmsUser;
        internal System.Windows.Forms.ToolStripMenuItem mnuUserNew;
        internal System.Windows.Forms.ToolStripMenuItem mnuUserEdit;
        internal System.Windows.Forms.ToolStripSeparator ToolStripMenuItem1;
        internal System.Windows.Forms.ToolStripMenuItem mnuUserDelete;
        internal System.Windows.Forms.ContextMenuStrip cmsLS;
        internal System.Windows.Forms.ToolStripMenuItem mnuLSNew;
        internal System.Windows.Forms.ToolStripMenuItem mnuLsEdit;
        internal System.Windows.Forms.ToolStripSeparator ToolStripMenuItem2;
        internal System.Windows.Forms.ToolStripMenuItem mnuLsDelete;
        internal System.Windows.Forms.ContextMenuStrip cmsGroup;
        internal System.Windows.Forms.ToolStripMenuItem mnuGroupNew;
        internal System.Windows.Forms.ToolStripMenuItem mnuGroupEdit;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator9;
        internal System.Windows.Forms.ToolStripMenuItem mnuGroupDelete;
        internal System.Windows.Forms.Label lblBtnLinkServer;
        internal System.Windows.Forms.PictureBox btnLinkServer;
        internal System.Windows.Forms.Label lblBtnServices;
        internal System.Windows.Forms.PictureBox btnServices;
        internal System.Windows.Forms.ToolStripButton tsbRun;
        internal System.Windows.Forms.ToolStripButton tsbStop;
        internal System.Windows.Forms.ToolStripButton tsbRefresh;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator2;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator1;
        internal System.Windows.Forms.ContextMenuStrip cmsServices;
        internal System.Windows.Forms.ToolStripMenuItem mnuServiceStart;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator4;
        internal System.Windows.Forms.ToolStripMenuItem mnuServiceProperties;
        internal System.Windows.Forms.ToolStripMenuItem mnuServiceStop;
        internal System.Windows.Forms.Label lblBtnChatServer;
        internal System.Windows.Forms.PictureBox btnChatServer;
        internal System.Windows.Forms.Panel pnlLS;
        internal System.Windows.Forms.RadioButton optLite;
        internal System.Windows.Forms.Label Label1;
        internal System.Windows.Forms.Label Label2;
        internal System.Windows.Forms.RadioButton optCentral;
        internal System.Windows.Forms.Button btnLSSave;
        internal System.Windows.Forms.Label Label4;
        internal System.Windows.Forms.Button btnLSReset;
        internal System.Windows.Forms.Panel pnlCS;
        internal System.Windows.Forms.CheckBox chkProxy;
        internal System.Windows.Forms.GroupBox gbProxy;
        internal System.Windows.Forms.TextBox txtProxyPassword;
        internal System.Windows.Forms.Label Label11;
        internal System.Windows.Forms.Label Label12;
        internal System.Windows.Forms.TextBox txtProxyUser;
        internal System.Windows.Forms.TextBox txtProxyPort;
        internal System.Windows.Forms.Label Label10;
        internal System.Windows.Forms.Label Label9;
        internal System.Windows.Forms.TextBox txtProxyServer;
        internal System.Windows.Forms.CheckBox chkEncryption;
        internal System.Windows.Forms.GroupBox gbEncrypt;
        internal System.Windows.Forms.TextBox txtCustomKey;
        internal System.Windows.Forms.RadioButton optCustomKey;
        internal System.Windows.Forms.RadioButton optSystemKey;
        internal System.Windows.Forms.TextBox txtAccessKey;
        internal System.Windows.Forms.Label Label8;
        internal System.Windows.Forms.TextBox txtChatServer;
        internal System.Windows.Forms.Label Label7;
        internal System.Windows.Forms.LinkLabel LinkLabel1;
        internal System.Windows.Forms.Label Label6;
        internal System.Windows.Forms.CheckBox chkCSConnect;
        internal System.Windows.Forms.Label Label5;
        internal System.Windows.Forms.Button btnCSReset;
        internal System.Windows.Forms.Button btnCSSave;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator3;
        internal System.Windows.Forms.ToolStripLabel ToolStripLSStatus;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator5;
        internal System.Windows.Forms.ToolStripLabel ToolStripCSStatus;
        internal System.Windows.Forms.Label Label13;
        internal System.Windows.Forms.Label Label14;
        internal System.Windows.Forms.TextBox txtLogPath;
        internal System.Windows.Forms.CheckBox chkLog;
        internal System.Windows.Forms.Button btnLogBrowse;
        internal System.Windows.Forms.Panel Panel2;
        internal System.Windows.Forms.Label lblHostName;
        internal System.Windows.Forms.RadioButton optListenByHostName;
        internal System.Windows.Forms.RadioButton optListenByIP;
        internal System.Windows.Forms.ComboBox cboListenIP;
        internal System.Windows.Forms.TextBox txtOMRegID;
        internal System.Windows.Forms.Label Label3;
        internal System.Windows.Forms.Label Label15;
        internal System.Windows.Forms.TextBox txtCompanyName;
        internal System.Windows.Forms.Label Label16;
    }
}
