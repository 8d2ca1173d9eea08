using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Windows.Forms;
using BELREDOR.OMCommon;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TorsaVo.Tests {
    /// <summary>
    /// The manager's window in this process (the tests run from the folder of
    /// TorsaVo.exe, so it finds ls.cfg and the server there), with the sc stand-in on PATH.
    /// </summary>
    public class ManagerTests : IDisposable {
        static readonly string Folder = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string Cfg = Path.Combine(Folder, "ls.cfg");

        public ManagerTests() {
            File.WriteAllLines(Cfg, new[] { "IP=ALL", "BroadcastIP=127.0.0.1", "Mode=L" });
        }

        public void Dispose() {
            Sc("stop VeldaLorLS");
            Sc("delete VeldaLorLS");
        }

        static void Sc(string args) {
            Process.Start(new ProcessStartInfo("sc", args) { UseShellExecute = false, RedirectStandardOutput = true }).WaitForExit();
        }

        static bool ServerListens() {
            try {
                using (new TcpClient("127.0.0.1", 14221)) return true;
            } catch (SocketException) {
                return false;
            }
        }

        [Fact]
        public void ListsTheServiceKeepsTheViewAndSorts() {
            Main m = Ui.Open();
            ListView list = Ui.Get<ListView>(m, "lstView");
            Assert.Equal(new[] { "VeldaLor Server", "", "TCP:14221", "VeldaLor Server" }, list.Items[0].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text));
            Ui.Click(m, "TileToolStripMenuItem_Click");
            typeof(Main).GetMethod("lstView_ColumnClick", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(m, new object[] { null, new ColumnClickEventArgs(0) });
            Assert.Equal("> Service Name", list.Columns[0].Text);
            Ui.Click(m, "StatusBarToolStripMenuItem_Click");
            Assert.False(Ui.Get<StatusStrip>(m, "StatusStrip").Visible);
            m.Close();
            m = Ui.Open();
            Assert.Equal(View.Tile, Ui.Get<ListView>(m, "lstView").View);
            Ui.Click(m, "DetailsToolStripMenuItem_Click");
            m.Close();
        }

        [Fact]
        public void ComparerOrdersByColumnBothWays() {
            var a = new ListViewItem(new[] { "b", "1" });
            var b = new ListViewItem(new[] { "a", "2" });
            Assert.True(new ListViewComparer(0, SortOrder.Ascending).Compare(a, b) > 0);
            Assert.True(new ListViewComparer(1, SortOrder.Descending).Compare(a, b) > 0);
        }

        [Fact]
        public void StartShowsRunningAndStopEndsTheServer() {
            Main m = Ui.Open();
            Assert.Empty(Ui.Click(m, "tsbRun_Click"));
            Assert.Equal("Running", Ui.Get<ListView>(m, "lstView").Items[0].SubItems[1].Text);
            Assert.True(ServerListens());
            ToolStripItem ls = Ui.Get<ToolStripLabel>(m, "ToolStripLSStatus");
            Assert.True(Ui.PumpUntil(() => ls.Text == "VeldaLor Server Status: Running"), ls.Text);
            Assert.Empty(Ui.Click(m, "mnuServiceStop_Click"));
            Assert.False(ServerListens());
            Assert.Equal("VeldaLor Server Status: STOPPED!", ls.Text);
            m.Close();
        }

        [Fact]
        public void ARunningServiceIsShownRunningUnderAToolbarInView() {
            Sc("create VeldaLorLS binPath= " + Path.Combine(Folder, "VeldaLorServerService.exe"));
            Sc("start VeldaLorLS");
            Main m = Ui.Open();
            Assert.Equal("Running", Ui.Get<ListView>(m, "lstView").Items[0].SubItems[1].Text);
            Assert.True(Ui.Get<ToolStripButton>(m, "tsbStop").Enabled);
            ToolStripItem ls = Ui.Get<ToolStripLabel>(m, "ToolStripLSStatus");
            Assert.True(Ui.PumpUntil(() => ls.Text == "VeldaLor Server Status: Running"), ls.Text);
            ToolStrip bar = Ui.Get<ToolStrip>(m, "tStrip");
            Assert.True(bar.Parent.ClientRectangle.Contains(bar.Bounds), bar.Bounds + " in " + bar.Parent.ClientRectangle);
            Assert.Equal(ToolStripItemPlacement.Main, ls.Placement);
            m.Close();
        }

        [Fact]
        public void MissingServiceProgramIsReported() {
            string exe = Path.Combine(Folder, "VeldaLorServerService.exe");
            File.Move(exe, exe + ".aside");
            try {
                Main m = Ui.Open();
                Assert.Contains("The following file is missing", string.Join("", Ui.Click(m, "tsbRun_Click")));
                m.Close();
            } finally {
                File.Move(exe + ".aside", exe);
            }
        }

        [Fact]
        public void ChatServerErrorShowsRed() {
            File.AppendAllLines(Cfg, new[] { "CS=Y", "CSServer=127.0.0.1:1" });
            Main m = Ui.Open();
            Ui.Click(m, "tsbRun_Click");
            ToolStripItem cs = Ui.Get<ToolStripLabel>(m, "ToolStripCSStatus");
            Assert.True(Ui.PumpUntil(() => cs.Text == "Chat Server Connection: Err: Unable to Connect"), cs.Text);
            Assert.Equal(System.Drawing.Color.Red, cs.ForeColor);
            m.Close();
        }

        [Fact]
        public void ServerPanelChecksSavesAndTheServerReadsIt() {
            Main m = Ui.Open();
            Ui.Click(m, "btnLinkServer_Click");
            Assert.True(Ui.Get<RadioButton>(m, "optLite").Checked);
            TextBox regId = Ui.Get<TextBox>(m, "txtOMRegID"), company = Ui.Get<TextBox>(m, "txtCompanyName");
            regId.Text = "KEY";
            Assert.Contains("Company Name is required!", Ui.Click(m, "btnLSSave_Click").Single());
            company.Text = "Acme";
            Assert.Contains("Invalid VeldaLor Server Registration Key!", Ui.Click(m, "btnLSSave_Click").Single());
            regId.Text = "";
            Ui.Get<RadioButton>(m, "optListenByIP").Checked = true;
            Ui.Get<ComboBox>(m, "cboListenIP").Items.Add("127.0.0.1");
            Ui.Get<ComboBox>(m, "cboListenIP").SelectedItem = "127.0.0.1";
            Assert.Contains("Please select valid Binding IP Address", Ui.Click(m, "btnLSSave_Click").Single());
            Ui.Get<ComboBox>(m, "cboListenIP").SelectedItem = "ALL";
            Ui.Get<RadioButton>(m, "optCentral").Checked = true;
            Ui.Get<CheckBox>(m, "chkLog").Checked = true;
            Ui.Get<TextBox>(m, "txtLogPath").Text = "/no/such/folder";
            Assert.Contains("Please provide a valid Path", Ui.Click(m, "btnLSSave_Click").Single());
            Ui.Get<TextBox>(m, "txtLogPath").Text = Folder;
            Assert.Empty(Ui.Click(m, "btnLSSave_Click"));
            string[] saved = File.ReadAllLines(Cfg);
            Assert.Contains("Mode=C", saved);
            Assert.Contains("IP=ALL", saved);
            Assert.Contains("ChatLog=True", saved);
            using (var c = new TcpClient("127.0.0.1", 14221)) {
                c.GetStream().Write(new byte[] { 2, (byte)'h', (byte)'^', (byte)'x', (byte)'^', (byte)'u', (byte)'^', (byte)'d', (byte)'^', (byte)'g' }, 0, 10);
                var buf = new byte[100];
                string reply = System.Text.Encoding.ASCII.GetString(buf, 0, c.GetStream().Read(buf, 0, 100));
                Assert.StartsWith("\u000f1_1^1^", reply);
            }
            m.Close();
        }

        [Fact]
        public void ChatServerPanelChecksAndSaves() {
            Main m = Ui.Open();
            Ui.Click(m, "btnChatServer_Click");
            Ui.Get<CheckBox>(m, "chkCSConnect").Checked = true;
            Ui.Get<TextBox>(m, "txtChatServer").Text = "";
            Assert.Contains("Server is required!", Ui.Click(m, "btnCSSave_Click").Single());
            Ui.Get<TextBox>(m, "txtChatServer").Text = "127.0.0.1:1";
            Assert.Contains("Access Key is required!", Ui.Click(m, "btnCSSave_Click").Single());
            Ui.Get<TextBox>(m, "txtAccessKey").Text = "secret key";
            Ui.Get<CheckBox>(m, "chkEncryption").Checked = true;
            Ui.Get<RadioButton>(m, "optCustomKey").Checked = true;
            Assert.Contains("Custom Key is required!", Ui.Click(m, "btnCSSave_Click").Single());
            Ui.Get<TextBox>(m, "txtCustomKey").Text = "custom";
            Assert.Empty(Ui.Click(m, "btnCSSave_Click"));
            ConfigOpt.Initialize(Cfg);
            Assert.Equal("Y", ConfigOpt.GetOption("CS", ""));
            Assert.Equal("secret key", modSettingEnc.DecryptStr(ConfigOpt.GetOption("Access", ""), "OM"));
            Assert.Equal("custom", modSettingEnc.DecryptStr(ConfigOpt.GetOption("EncText", ""), "OM"));
            m.Close();
        }

        [Fact]
        public void AboutOpens() {
            Main m = Ui.Open();
            Assert.Contains("About", Ui.Click(m, "AboutToolStripMenuItem_Click").Single());
            m.Close();
        }

        [Fact]
        public void UninstallArgumentStopsTheServiceAndCloses() {
            Sc("create VeldaLorLS binPath= " + Path.Combine(Folder, "VeldaLorServerService.exe"));
            Sc("start VeldaLorLS");
            Assert.True(ServerListens());
            Process p = Process.Start(new ProcessStartInfo("mono", "TorsaVo.exe uninstall") { WorkingDirectory = Folder, UseShellExecute = false });
            Assert.True(p.WaitForExit(30000));
            Assert.False(ServerListens());
        }

        [Fact]
        public void ResetReloadsThePanel() {
            Main m = Ui.Open();
            Ui.Click(m, "btnLinkServer_Click");
            Ui.Get<RadioButton>(m, "optCentral").Checked = true;
            Ui.Click(m, "btnLSReset_Click");
            Assert.True(Ui.Get<RadioButton>(m, "optLite").Checked);
            Assert.Single(Ui.Click(m, "btnLogBrowse_Click"));
            m.Close();
        }
    }
}
