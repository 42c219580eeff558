// Stand-in for the MMC 3.0 managed snap-in SDK (namespace Microsoft.ManagementConsole), which no
// registry serves: only the types and members that 016_FenrirexMMC's snap-in calls, written from
// those callers. The snap-in side lives here; the console's side (the window that shows the scope
// tree, result list, actions and property sheets, and a driver for tests) is in ConsoleHost.cs and
// ConsoleWindow.cs. Everything runs synchronously on the caller's thread.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Microsoft.ManagementConsole
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SnapInSettingsAttribute : Attribute
    {
        public SnapInSettingsAttribute(string snapInGuid) { }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Vendor { get; set; }
    }

    /// <summary>The snap-in: its root scope node and the image lists that ImageIndex values point into.</summary>
    public abstract class SnapIn
    {
        // The snap-in whose code is running: set while the snap-in is constructed and by the console
        // before each call into it, so a scope node constructed then knows its snap-in at once.
        internal static SnapIn Current;
        private ScopeNode rootNode;
        internal readonly ImageList SmallImageList = new ImageList { ImageSize = new Size(16, 16), ColorDepth = ColorDepth.Depth32Bit };
        internal readonly ImageList LargeImageList = new ImageList { ImageSize = new Size(32, 32), ColorDepth = ColorDepth.Depth32Bit };

        protected SnapIn() { Current = this; }

        public ImageList.ImageCollection SmallImages => SmallImageList.Images;
        public ImageList.ImageCollection LargeImages => LargeImageList.Images;

        public ScopeNode RootNode
        {
            get => rootNode;
            set { rootNode = value; if (value != null) value.snapIn = this; }
        }
    }

    [Flags]
    public enum StandardVerbs { None = 0, Delete = 1, Properties = 2, Refresh = 4, Rename = 8 }

    /// <summary>Progress of a synchronous call (delete, rename, selection change): shown in the console's status bar.</summary>
    public class SyncStatus
    {
        private readonly System.Action<string> report;
        internal SyncStatus(System.Action<string> report) { this.report = report; }
        public void ReportProgress(int workProcessed, int totalWork, string statusText) => report(statusText);
        public void Complete(string statusText, bool succeeded) => report(statusText);
    }

    /// <summary>Progress of an action, refresh or view initialisation: shown in the console's status bar.</summary>
    public class AsyncStatus
    {
        private readonly System.Action<string> report;
        internal AsyncStatus(System.Action<string> report) { this.report = report; }
        public void ReportProgress(int workProcessed, int totalWork, string statusText) => report(statusText);
        public void Complete(string statusText, bool succeeded) => report(statusText);
    }

    public abstract class ActionsPaneItem
    {
        public object Tag { get; set; }
    }

    /// <summary>An entry of an actions pane; choosing it calls the owner's OnAction or OnSelectionAction.</summary>
    public class Action : ActionsPaneItem
    {
        public Action(string displayName, string description, int imageIndex, object tag)
        {
            DisplayName = displayName;
            Description = description;
            ImageIndex = imageIndex;
            Tag = tag;
        }

        public string DisplayName { get; }
        internal string Description { get; }
        internal int ImageIndex { get; }
    }

    public class ActionSeparator : ActionsPaneItem { }

    public class ActionsPaneItemCollection : Collection<ActionsPaneItem> { }

    public class ScopeNodeCollection : Collection<ScopeNode>
    {
        private readonly ScopeNode owner;
        internal ScopeNodeCollection(ScopeNode owner) { this.owner = owner; }

        protected override void InsertItem(int index, ScopeNode item)
        {
            item.Parent = owner;
            base.InsertItem(index, item);
        }
    }

    /// <summary>Describes a list view that the console creates (from ViewType) when its scope node is shown.</summary>
    public class MmcListViewDescription
    {
        public string DisplayName { get; set; }
        public Type ViewType { get; set; }
        public MmcListViewOptions Options { get; set; }
    }

    public class ViewDescriptionCollection : Collection<MmcListViewDescription>
    {
        public int DefaultIndex { get; set; }
    }

    /// <summary>A node of the scope tree.</summary>
    public class ScopeNode
    {
        internal SnapIn snapIn;

        public ScopeNode()
        {
            snapIn = SnapIn.Current;
            Children = new ScopeNodeCollection(this);
        }

        public string DisplayName { get; set; }
        public int ImageIndex { get; set; }
        private int? selectedImageIndex;
        /// <summary>The image shown while the node is selected; the node's ImageIndex until set.</summary>
        public int SelectedImageIndex
        {
            get => selectedImageIndex ?? ImageIndex;
            set => selectedImageIndex = value;
        }
        public object Tag { get; set; }
        public StandardVerbs EnabledStandardVerbs { get; set; }
        public ActionsPaneItemCollection ActionsPaneItems { get; } = new ActionsPaneItemCollection();
        public ViewDescriptionCollection ViewDescriptions { get; } = new ViewDescriptionCollection();
        public ScopeNodeCollection Children { get; }
        public ScopeNode Parent { get; internal set; }
        public SnapIn SnapIn => snapIn ?? Parent?.SnapIn;

        /// <summary>Raised when the console shows this node's actions (the node is selected).</summary>
        public event EventHandler ActionsActivated;
        internal void RaiseActionsActivated() => ActionsActivated?.Invoke(this, EventArgs.Empty);

        protected internal virtual void OnAction(Action action, AsyncStatus status) { }
        protected internal virtual void OnRefresh(AsyncStatus status) { }
        protected internal virtual void OnDelete(SyncStatus status) { }
        protected internal virtual void OnRename(string newText, SyncStatus status) { }
        protected internal virtual void OnAddPropertyPages(PropertyPageCollection propertyPageCollection) { }
    }

    /// <summary>A row of a list view: the name goes in column 0, SubItemDisplayNames(i) in column i + 1.</summary>
    public class ResultNode
    {
        public string DisplayName { get; set; }
        public int ImageIndex { get; set; }
        public List<string> SubItemDisplayNames { get; } = new List<string>();

        internal string ColumnText(int column) =>
            column == 0 ? DisplayName : column - 1 < SubItemDisplayNames.Count ? SubItemDisplayNames[column - 1] : "";
    }

    public class ResultNodeCollection : Collection<ResultNode> { }

    [Flags]
    public enum MmcListViewOptions { None = 0, SingleSelect = 1, AutoSelectFirstItem = 2, ExcludeFromNavigation = 4 }

    public enum MmcListViewMode { LargeIcon, List, Report, Tile }

    public enum MmcListViewColumnFormat { Left, Right, Center }

    public class MmcListViewColumn
    {
        public MmcListViewColumn(string title, int width) : this(title, width, MmcListViewColumnFormat.Left, true) { }

        public MmcListViewColumn(string title, int width, MmcListViewColumnFormat format, bool visible)
        {
            Title = title;
            Width = width;
            Format = format;
            Visible = visible;
        }

        public string Title { get; set; }
        internal int Width { get; private set; }
        internal MmcListViewColumnFormat Format { get; }
        internal bool Visible { get; }
        public void SetWidth(int width) => Width = width;
    }

    public class MmcListViewColumnCollection : Collection<MmcListViewColumn> { }

    /// <summary>What the console offers for the current selection of result nodes: actions and verbs.</summary>
    public class SelectionData
    {
        public ActionsPaneItemCollection ActionsPaneItems { get; } = new ActionsPaneItemCollection();
        public StandardVerbs EnabledStandardVerbs { get; set; }
        /// <summary>Set by Update, cleared by Clear: whether the selection's actions and verbs are offered.</summary>
        internal object SelectionObject { get; private set; }

        public void Update(object selectionObject, bool multiSelection, object helpTopic, object sharedData)
        {
            SelectionObject = selectionObject;
        }

        public void Clear()
        {
            SelectionObject = null;
            ActionsPaneItems.Clear();
            EnabledStandardVerbs = StandardVerbs.None;
        }
    }

    /// <summary>The result pane of a scope node: columns and rows, with its own actions and the selection's.</summary>
    public class MmcListView
    {
        public MmcListView()
        {
            Columns.Add(new MmcListViewColumn("Name", 200));
        }

        public ScopeNode ScopeNode { get; internal set; }
        internal MmcListViewOptions Options { get; set; }
        public MmcListViewColumnCollection Columns { get; } = new MmcListViewColumnCollection();
        public ResultNodeCollection ResultNodes { get; } = new ResultNodeCollection();
        public ReadOnlyCollection<ResultNode> SelectedNodes { get; internal set; } = new ReadOnlyCollection<ResultNode>(new ResultNode[0]);
        public MmcListViewMode Mode { get; set; }
        public string DescriptionBarText { get; set; }
        public ActionsPaneItemCollection ActionsPaneItems { get; } = new ActionsPaneItemCollection();
        public SelectionData SelectionData { get; } = new SelectionData();

        /// <summary>Orders the rows by the text of one column, ascending.</summary>
        public void Sort(int column)
        {
            var rows = ResultNodes.OrderBy(n => n.ColumnText(column), StringComparer.CurrentCultureIgnoreCase).ToList();
            ResultNodes.Clear();
            rows.ForEach(ResultNodes.Add);
        }

        protected internal virtual void OnInitialize(AsyncStatus status) { }
        protected internal virtual void OnAction(Action action, AsyncStatus status) { }
        protected internal virtual void OnSelectionChanged(SyncStatus status) { }
        protected internal virtual void OnSelectionAction(Action action, AsyncStatus status) { }
        protected internal virtual void OnDelete(SyncStatus status) { }
        protected internal virtual void OnRename(string newText, SyncStatus status) { }
        protected internal virtual void OnAddPropertyPages(PropertyPageCollection propertyPageCollection) { }
    }

    /// <summary>A tab of a property sheet; Control is what the tab shows.</summary>
    public class PropertyPage
    {
        private bool dirty;
        internal System.Action DirtyChanged;

        public string Title { get; set; }
        public Control Control { get; set; }

        /// <summary>Set by the page when its values changed: the sheet then offers Apply.</summary>
        public bool Dirty
        {
            get => dirty;
            set { dirty = value; DirtyChanged?.Invoke(); }
        }

        protected internal virtual void OnInitialize() { }
        protected internal virtual bool OnApply() => true;
        protected internal virtual bool OnOK() => OnApply();
        protected internal virtual bool QueryCancel() => true;
        protected internal virtual void OnCancel() { }
        protected internal virtual void OnDestroy() { }
    }

    public class PropertyPageCollection : Collection<PropertyPage> { }
}
