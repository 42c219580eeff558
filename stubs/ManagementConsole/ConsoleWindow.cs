// Stand-in for the management console's window (MMC itself can't be had here): a plain WinForms
// window over ConsoleHost with the scope tree on the left, the description bar and result list in
// the middle (child scope nodes first, then the view's result nodes), and the actions pane on the
// right (the node's and view's actions, other views, the node's verbs, then the selection's actions
// and verbs). PropertySheetWindow is the property sheet: the pages' controls in tabs with OK,
// Cancel and Apply.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Microsoft.ManagementConsole.Advanced
{
    public class ConsoleWindow : Form
    {
        private readonly ConsoleHost host;
        private readonly TreeView tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        private readonly ListView list = new ListView { Dock = DockStyle.Fill, FullRowSelect = true, HideSelection = false };
        private readonly Label descriptionBar = new Label { Dock = DockStyle.Top, Height = 24, TextAlign = ContentAlignment.MiddleLeft, BackColor = SystemColors.ControlDark, ForeColor = Color.White };
        private readonly FlowLayoutPanel actionsPane = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoScroll = true };
        private readonly ToolStripStatusLabel statusLabel = new ToolStripStatusLabel();
        private bool syncing, selectionPending;

        public ConsoleWindow(ConsoleHost host)
        {
            this.host = host;
            Text = host.Title;
            Size = new Size(1100, 650);
            tree.ImageList = host.SnapIn.SmallImageList;
            list.SmallImageList = host.SnapIn.SmallImageList;
            list.LargeImageList = host.SnapIn.LargeImageList;

            var right = new SplitContainer { Dock = DockStyle.Fill, FixedPanel = FixedPanel.Panel2 };
            right.Panel1.Controls.Add(list);
            right.Panel1.Controls.Add(descriptionBar);
            right.Panel2.Controls.Add(actionsPane);
            var outer = new SplitContainer { Dock = DockStyle.Fill, FixedPanel = FixedPanel.Panel1 };
            outer.Panel1.Controls.Add(tree);
            outer.Panel2.Controls.Add(right);
            var statusStrip = new StatusStrip();
            statusStrip.Items.Add(statusLabel);
            Controls.Add(outer);
            Controls.Add(statusStrip);
            Load += (s, e) =>
            {
                outer.SplitterDistance = 240;
                right.SplitterDistance = right.Width - 250;
                Do(() => host.SelectNode());
                tree.Nodes[0].Expand();
            };

            tree.AfterSelect += (s, e) =>
            {
                if (!syncing && e.Node.Tag != host.SelectedNode) Do(() => host.SelectNode((ScopeNode)e.Node.Tag, -1));
            };
            list.SelectedIndexChanged += (s, e) =>
            {
                // One OnSelectionChanged for a whole change of selection, once the list has settled.
                if (syncing || selectionPending || host.View == null) return;
                selectionPending = true;
                BeginInvoke((System.Action)(() =>
                {
                    selectionPending = false;
                    Do(() => host.SelectResults(list.SelectedItems.Cast<ListViewItem>().Select(i => i.Tag).OfType<ResultNode>().ToList()));
                }));
            };
            list.ItemActivate += (s, e) =>
            {
                var item = list.SelectedItems.Cast<ListViewItem>().FirstOrDefault();
                if (item?.Tag is ScopeNode node) Do(() => host.SelectNode(node, -1));
                else if (item != null && (host.SelectionVerbs & StandardVerbs.Properties) != 0) ShowProperties(true);
            };
            host.Changed += (s, e) => Sync();
        }

        // Runs a user's command; a snap-in's exception is shown, as the console does.
        private void Do(System.Action command)
        {
            try
            {
                command();
            }
            catch (Exception e)
            {
                MessageBox.Show(this, e.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void Sync()
        {
            syncing = true;
            try
            {
                SyncTree(tree.Nodes, new[] { host.SnapIn.RootNode });
                SyncList();
                SyncActions();
                descriptionBar.Text = host.View?.DescriptionBarText;
                statusLabel.Text = host.StatusText;
            }
            finally
            {
                syncing = false;
            }
        }

        private void SyncTree(TreeNodeCollection items, IList<ScopeNode> nodes)
        {
            if (!items.Cast<TreeNode>().Select(t => t.Tag).SequenceEqual(nodes))
            {
                var old = items.Cast<TreeNode>().ToDictionary(t => t.Tag);
                items.Clear();
                foreach (var node in nodes)
                    items.Add(old.TryGetValue(node, out var t) ? t : new TreeNode { Tag = node });
            }
            foreach (TreeNode item in items)
            {
                var node = (ScopeNode)item.Tag;
                item.Text = node.DisplayName;
                item.ImageIndex = node.ImageIndex;
                item.SelectedImageIndex = node.SelectedImageIndex;
                SyncTree(item.Nodes, node.Children);
                if (node == host.SelectedNode && tree.SelectedNode != item) tree.SelectedNode = item;
            }
        }

        private void SyncList()
        {
            var view = host.View;
            list.BeginUpdate();
            list.Items.Clear();
            list.Columns.Clear();
            var columns = view == null ? new List<int> { 0 } : Enumerable.Range(0, view.Columns.Count).Where(i => view.Columns[i].Visible).ToList();
            foreach (var i in columns)
            {
                var column = view?.Columns[i] ?? new MmcListViewColumn("Name", 200);
                list.Columns.Add(column.Title, column.Width, column.Format == MmcListViewColumnFormat.Right ? HorizontalAlignment.Right : column.Format == MmcListViewColumnFormat.Center ? HorizontalAlignment.Center : HorizontalAlignment.Left);
            }
            list.View = view == null ? System.Windows.Forms.View.List : new[] { System.Windows.Forms.View.LargeIcon, System.Windows.Forms.View.List, System.Windows.Forms.View.Details, System.Windows.Forms.View.Tile }[(int)view.Mode];
            list.MultiSelect = view == null || (view.Options & MmcListViewOptions.SingleSelect) == 0;
            if (host.SelectedNode != null)
                foreach (var node in host.SelectedNode.Children)
                    list.Items.Add(new ListViewItem(node.DisplayName, node.ImageIndex) { Tag = node });
            if (view != null)
                foreach (var node in view.ResultNodes)
                {
                    var item = new ListViewItem(columns.Select(node.ColumnText).ToArray(), node.ImageIndex) { Tag = node };
                    list.Items.Add(item);
                    item.Selected = view.SelectedNodes.Contains(node);
                }
            list.EndUpdate();
        }

        private void SyncActions()
        {
            actionsPane.SuspendLayout();
            actionsPane.Controls.Clear();
            var node = host.SelectedNode;
            var view = host.View;
            if (node != null)
            {
                AddHeader(node.DisplayName);
                AddItems(node.ActionsPaneItems.Concat(view?.ActionsPaneItems ?? Enumerable.Empty<ActionsPaneItem>()));
                for (var i = 0; i < node.ViewDescriptions.Count; i++)
                {
                    var index = i;
                    if (view == null || index != host.ViewIndex)
                        AddLink("View: " + node.ViewDescriptions[i].DisplayName, () => host.SelectNode(node, index));
                }
                AddVerbs(node.EnabledStandardVerbs, false);
            }
            if (host.SelectionActive)
            {
                AddHeader(view.SelectedNodes.Count == 1 ? view.SelectedNodes[0].DisplayName : "Selected Items");
                AddItems(view.SelectionData.ActionsPaneItems);
                AddVerbs(view.SelectionData.EnabledStandardVerbs, true);
            }
            actionsPane.ResumeLayout();
        }

        private void AddHeader(string text) =>
            actionsPane.Controls.Add(new Label { Text = text, AutoSize = false, Width = 230, Height = 22, TextAlign = ContentAlignment.MiddleLeft, Font = new Font(Font, FontStyle.Bold), BackColor = SystemColors.ControlLight });

        private void AddItems(IEnumerable<ActionsPaneItem> items)
        {
            foreach (var item in items)
                if (item is Action action) AddLink(action.DisplayName, () => host.RunAction(action));
                else actionsPane.Controls.Add(new Label { AutoSize = false, Width = 230, Height = 2, BorderStyle = BorderStyle.Fixed3D });
        }

        private void AddVerbs(StandardVerbs verbs, bool onSelection)
        {
            if ((verbs & StandardVerbs.Refresh) != 0 && !onSelection) AddLink("Refresh", () => host.Refresh());
            if ((verbs & StandardVerbs.Delete) != 0) AddLink("Delete", () => host.Delete(onSelection));
            if ((verbs & StandardVerbs.Rename) != 0) AddLink("Rename", () =>
            {
                var current = onSelection ? host.View.SelectedNodes.FirstOrDefault()?.DisplayName : host.SelectedNode.DisplayName;
                // Renaming asks for the new name in an input box, while MMC edits the label in
                // place in the tree or the list.
                var text = Microsoft.VisualBasic.Interaction.InputBox("New name:", "Rename", current);
                if (!string.IsNullOrEmpty(text) && text != current) host.Rename(onSelection, text);
            });
            if ((verbs & StandardVerbs.Properties) != 0) AddLink("Properties", () => ShowProperties(onSelection));
        }

        private void AddLink(string text, System.Action command)
        {
            var link = new LinkLabel { Text = text, AutoSize = false, Width = 218, Height = 20, Margin = new Padding(12, 0, 0, 0), LinkBehavior = LinkBehavior.HoverUnderline };
            link.LinkClicked += (s, e) => Do(command);
            actionsPane.Controls.Add(link);
        }

        private void ShowProperties(bool onSelection) => Do(() =>
        {
            // The sheet is modal here and blocks the window until it closes, while MMC shows
            // property sheets modeless.
            using (var sheet = host.OpenProperties(onSelection))
                sheet.ShowDialog(this);
            Sync(); // the pages may have changed what the tree and list show
        });
    }

    /// <summary>The property sheet: one tab per page. Tests call Apply, OK and Cancel without showing it.</summary>
    public class PropertySheetWindow : Form
    {
        private readonly Button apply = new Button { Text = "Apply", Enabled = false };
        private bool finished;

        public PropertySheetWindow(string title, PropertyPageCollection pages)
        {
            Pages = pages;
            Text = title;
            Size = new Size(560, 620);
            var tabs = new TabControl { Dock = DockStyle.Fill };
            foreach (var page in pages)
            {
                var tab = new TabPage(page.Title);
                if (page.Control != null)
                {
                    page.Control.Dock = DockStyle.Fill;
                    tab.Controls.Add(page.Control);
                }
                tabs.TabPages.Add(tab);
                page.DirtyChanged = () => apply.Enabled = Pages.Any(p => p.Dirty);
            }
            var ok = new Button { Text = "OK" };
            var cancel = new Button { Text = "Cancel" };
            ok.Click += (s, e) => OK();
            cancel.Click += (s, e) => Cancel();
            apply.Click += (s, e) => Apply();
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            buttons.Controls.AddRange(new Control[] { apply, cancel, ok });
            Controls.Add(tabs);
            Controls.Add(buttons);
            AcceptButton = ok;
            FormClosing += (s, e) => e.Cancel = !finished && !(Pages.All(p => p.QueryCancel()) && End(DialogResult.Cancel, false));
            foreach (var page in pages) page.OnInitialize();
        }

        public PropertyPageCollection Pages { get; }

        /// <summary>Calls each page's OnApply; a page that answers False stops it. Applied pages are no longer dirty.</summary>
        public bool Apply()
        {
            foreach (var page in Pages)
            {
                if (!page.OnApply()) return false;
                page.Dirty = false;
            }
            return true;
        }

        /// <summary>Calls each page's OnOK and, when all agree, closes the sheet.</summary>
        public bool OK() => Pages.All(p => p.OnOK()) && End(DialogResult.OK, true);

        /// <summary>Asks each page's QueryCancel and, when all agree, calls OnCancel and closes the sheet.</summary>
        public bool Cancel() => Pages.All(p => p.QueryCancel()) && End(DialogResult.Cancel, true);

        private bool End(DialogResult result, bool close)
        {
            finished = true;
            foreach (var page in Pages)
            {
                if (result == DialogResult.Cancel) page.OnCancel();
                page.OnDestroy();
            }
            DialogResult = result;
            if (close && !Modal) Close();
            return true;
        }
    }
}
