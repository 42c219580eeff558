// Stand-in for the management console itself (the MMC host program), which can't be had here: the
// console's part without a window. It creates the snap-in, keeps the selected scope node and the list
// view shown for it, and calls the snap-in the way the console does: selecting a node creates its
// view and initialises it, selecting rows calls OnSelectionChanged, an action calls OnAction or
// OnSelectionAction, the verbs call OnRefresh, OnDelete, OnRename and OnAddPropertyPages.
// ConsoleWindow shows it; tests drive it directly, e.g.
//   Dim console As New ConsoleHost(GetType(MySnapIn))
//   console.SelectNode("Realms") : console.RunAction("Add Realm")
//   console.SelectResults("alice") : Dim sheet = console.OpenProperties() : sheet.Apply()
// Snap-in exceptions reach the caller (the window shows them in a message box).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;

namespace Microsoft.ManagementConsole.Advanced
{
    public class ConsoleHost
    {
        public ConsoleHost(Type snapInType)
        {
            SnapIn = (SnapIn)Create(snapInType);
            Title = snapInType.GetCustomAttribute<SnapInSettingsAttribute>()?.DisplayName ?? snapInType.Name;
        }

        /// <summary>Loads the snap-in class typeName from the assembly at assemblyPath.</summary>
        public static ConsoleHost Load(string assemblyPath, string typeName) =>
            new ConsoleHost(Assembly.LoadFrom(assemblyPath).GetType(typeName, true));

        public SnapIn SnapIn { get; }
        public string Title { get; }
        public ScopeNode SelectedNode { get; private set; }
        /// <summary>The list view shown for the selected node (Nothing when the node describes none).</summary>
        public MmcListView View { get; private set; }
        public int ViewIndex { get; private set; }
        /// <summary>The last text the snap-in reported through a status object during the last call into it.</summary>
        public string StatusText { get; private set; } = "";

        /// <summary>Raised after each call into the snap-in, so a window can show what changed.</summary>
        public event EventHandler Changed;

        /// <summary>Selects the node found by display names below the root; no names selects the root.</summary>
        public void SelectNode(params string[] path) => SelectNode(FindNode(path), -1);

        /// <summary>Selects a node and shows its view viewIndex (-1: the node's default view).</summary>
        public void SelectNode(ScopeNode node, int viewIndex) => Call(() => Show(node, viewIndex));

        /// <summary>Shows another of the selected node's views, by its display name.</summary>
        public void SelectView(string displayName)
        {
            var index = SelectedNode.ViewDescriptions.ToList().FindIndex(d => d.DisplayName == displayName);
            if (index < 0) throw new ArgumentException("No view named " + displayName);
            SelectNode(SelectedNode, index);
        }

        public ScopeNode FindNode(params string[] path)
        {
            var node = SnapIn.RootNode;
            foreach (var name in path)
                node = node.Children.FirstOrDefault(c => c.DisplayName == name) ?? throw new ArgumentException("No scope node named " + name + " under " + node.DisplayName);
            return node;
        }

        /// <summary>Selects the view's result rows with these display names (none clears the selection).</summary>
        public void SelectResults(params string[] displayNames) =>
            SelectResults(displayNames.Select(name => View.ResultNodes.FirstOrDefault(n => n.DisplayName == name) ?? throw new ArgumentException("No result named " + name)).ToList());

        internal void SelectResults(IList<ResultNode> nodes) => Call(() =>
        {
            View.SelectedNodes = new ReadOnlyCollection<ResultNode>(nodes);
            View.OnSelectionChanged(new SyncStatus(Report));
        });

        /// <summary>The actions offered now: the selection's (after SelectionData.Update), the view's, the node's.</summary>
        public IEnumerable<Action> Actions =>
            (SelectionActive ? View.SelectionData.ActionsPaneItems : Enumerable.Empty<ActionsPaneItem>())
            .Concat(View?.ActionsPaneItems ?? Enumerable.Empty<ActionsPaneItem>())
            .Concat(SelectedNode?.ActionsPaneItems ?? Enumerable.Empty<ActionsPaneItem>())
            .OfType<Action>();

        /// <summary>Runs the offered action with this display name, as a click in the actions pane does.</summary>
        public void RunAction(string displayName) =>
            RunAction(Actions.FirstOrDefault(a => a.DisplayName == displayName) ?? throw new ArgumentException("No action named " + displayName + " is offered"));

        internal void RunAction(Action action) => Call(() =>
        {
            var status = new AsyncStatus(Report);
            if (SelectionActive && View.SelectionData.ActionsPaneItems.Contains(action)) View.OnSelectionAction(action, status);
            else if (View != null && View.ActionsPaneItems.Contains(action)) View.OnAction(action, status);
            else SelectedNode.OnAction(action, status);
        });

        internal bool SelectionActive => View?.SelectionData.SelectionObject != null;

        internal StandardVerbs SelectionVerbs => SelectionActive ? View.SelectionData.EnabledStandardVerbs : StandardVerbs.None;

        // The verbs act on the selected results when the selection enables them, else on the node.
        private bool OnSelection(StandardVerbs verb) => (SelectionVerbs & verb) != 0;

        public void Refresh()
        {
            Require(StandardVerbs.Refresh, false);
            Call(() => SelectedNode.OnRefresh(new AsyncStatus(Report)));
        }

        public void Delete() => Delete(OnSelection(StandardVerbs.Delete));

        internal void Delete(bool onSelection)
        {
            Require(StandardVerbs.Delete, onSelection);
            Call(() =>
            {
                if (onSelection) View.OnDelete(new SyncStatus(Report));
                else SelectedNode.OnDelete(new SyncStatus(Report));
            });
        }

        public void Rename(string newText) => Rename(OnSelection(StandardVerbs.Rename), newText);

        internal void Rename(bool onSelection, string newText)
        {
            Require(StandardVerbs.Rename, onSelection);
            Call(() =>
            {
                if (onSelection) View.OnRename(newText, new SyncStatus(Report));
                else SelectedNode.OnRename(newText, new SyncStatus(Report));
            });
        }

        /// <summary>Builds the property sheet (not shown) with the pages the node or the selection adds; each page is initialised.</summary>
        public PropertySheetWindow OpenProperties() => OpenProperties(OnSelection(StandardVerbs.Properties));

        internal PropertySheetWindow OpenProperties(bool onSelection)
        {
            Require(StandardVerbs.Properties, onSelection);
            var pages = new PropertyPageCollection();
            Call(() =>
            {
                if (onSelection) View.OnAddPropertyPages(pages);
                else SelectedNode.OnAddPropertyPages(pages);
            });
            var title = onSelection ? View.SelectedNodes.FirstOrDefault()?.DisplayName : SelectedNode.DisplayName;
            return new PropertySheetWindow(title + " Properties", pages);
        }

        private void Require(StandardVerbs verb, bool onSelection)
        {
            var enabled = onSelection ? SelectionVerbs : SelectedNode?.EnabledStandardVerbs ?? StandardVerbs.None;
            if ((enabled & verb) == 0) throw new InvalidOperationException(verb + " is not enabled here");
        }

        private void Report(string text) => StatusText = text ?? "";

        private void Show(ScopeNode node, int viewIndex)
        {
            SelectedNode = node;
            View = null;
            node.RaiseActionsActivated();
            if (node.ViewDescriptions.Count == 0) return;
            ViewIndex = viewIndex < 0 ? node.ViewDescriptions.DefaultIndex : viewIndex;
            var description = node.ViewDescriptions[ViewIndex];
            var view = (MmcListView)Create(description.ViewType);
            view.ScopeNode = node;
            view.Options = description.Options;
            View = view;
            view.OnInitialize(new AsyncStatus(Report));
            if ((description.Options & MmcListViewOptions.AutoSelectFirstItem) != 0 && view.ResultNodes.Count > 0)
            {
                view.SelectedNodes = new ReadOnlyCollection<ResultNode>(new[] { view.ResultNodes[0] });
                view.OnSelectionChanged(new SyncStatus(Report));
            }
        }

        // Every call into the snap-in: afterwards a selected node that the snap-in took out of the tree
        // gives way to its nearest ancestor still in it, and Changed is raised.
        private void Call(System.Action call)
        {
            SnapIn.Current = SnapIn;
            StatusText = "";
            try
            {
                call();
            }
            finally
            {
                var node = SelectedNode;
                while (node != null && !InTree(node)) node = node.Parent;
                if (node != SelectedNode && node != null) Show(node, -1);
                Changed?.Invoke(this, EventArgs.Empty);
            }
        }

        private bool InTree(ScopeNode node) =>
            node == SnapIn.RootNode || node.Parent != null && node.Parent.Children.Contains(node) && InTree(node.Parent);

        private static object Create(Type type)
        {
            try
            {
                return Activator.CreateInstance(type);
            }
            catch (TargetInvocationException e)
            {
                ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }
    }

    internal static class Program
    {
        // mono ManagementConsole.exe <path to the snap-in's assembly> <snap-in's full type name>
        [STAThread]
        private static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: ManagementConsole.exe <snap-in assembly> <snap-in type name>");
                return 2;
            }
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            ConsoleHost host;
            try
            {
                host = ConsoleHost.Load(args[0], args[1]);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("The snap-in could not be loaded: " + e);
                return 1;
            }
            if (host.SnapIn.RootNode == null)
            {
                Console.Error.WriteLine("The snap-in finished loading without a root node.");
                return 1;
            }
            Application.Run(new ConsoleWindow(host));
            return 0;
        }
    }
}
