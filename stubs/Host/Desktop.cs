// Stand-in for the host program's desktop SDK: module contracts, messages, the player and its 3D
// palette, ribbon and workspace descriptions, the frame and the editor base classes. Plain, in memory;
// messages go to the console, host actions are recorded.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Datacubist.simplebim.Developer.Core;
using Datacubist.simplebim.Developer.Core.DataCube.DataModel;
using Datacubist.simplebim.Developer.Core.DataCube.DataModelView;
using Datacubist.simplebim.Developer.Core.DataCube.Query;
using Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry;
using Datacubist.simplebim.Developer.Core.Settings;
using Datacubist.simplebim.Developer.Desktop.Geometry3D;
using Datacubist.simplebim.Developer.Desktop.Players;
using Datacubist.simplebim.Developer.Desktop.Ribbon;

namespace Datacubist.simplebim.Developer.Desktop
{
    public interface IDesktopAddonModule
    {
        Guid Guid { get; }
        string Name { get; }
        string Description { get; }
        Bitmap Image { get; }
        bool Enabled { get; }
        ReadOnlyCollection<Guid> Modules { get; }
        void ApplicationClose();
        void ApplicationStartup();
    }

    public interface IModelViewModule
    {
        Guid Guid { get; }
        string Name { get; }
        string Description { get; }
        bool Enabled { get; }
        Bitmap Image { get; }
        ModelView ModelView { get; }
        Guid DefaultWorkspaceGuid { get; }
        void SetPlayer(SingleModelPlayer player);
    }

    public interface IPaletteModule { }

    /// <summary>Writes each message to the console and keeps it; never modal.</summary>
    public static class Messages
    {
        public static List<string> Shown { get; } = new List<string>();

        public static void ShowError(string title, string text, IWin32Window owner) => Show("error", title, text);
        public static void ShowInfo(string title, string text, IWin32Window owner) => Show("info", title, text);

        static void Show(string kind, string title, string text)
        {
            var line = kind + ": " + title + ": " + text;
            Shown.Add(line);
            Console.WriteLine(line);
        }
    }
}

namespace Datacubist.simplebim.Developer.Desktop.Geometry3D
{
    /// <summary>The 3D palette: records what was isolated, hidden or shown.</summary>
    public class palette3DBase : IPaletteModule
    {
        public static readonly Guid PaletteTypeId = new Guid("5b3c8e2a-7d41-4f0e-9a6b-2c1d8e4f7a90");

        public palette3DBase(ModelView view) { View = view; }
        public ModelView View { get; }
        public bool AllHidden { get; private set; }
        /// <summary>The actors left visible by the last isolation; Nothing when all are shown.</summary>
        public HashSet<ActorKey> Isolated { get; private set; }
        public event Action Changed;

        public void HideAllObjects(bool b) { AllHidden = true; Isolated = null; Changed?.Invoke(); }
        public void ShowAllObjects(bool b) { AllHidden = false; Isolated = null; Changed?.Invoke(); }

        public void IsolateObjects(RowViewCollection rows, bool b)
        {
            AllHidden = false;
            Isolated = new HashSet<ActorKey>(rows.SelectMany(r => View.GetActorKeys(r)));
            Changed?.Invoke();
        }

        public bool IsVisible(RowView row) => !AllHidden && (Isolated == null || View.GetActorKeys(row).Any(Isolated.Contains));
    }
}

namespace Datacubist.simplebim.Developer.Desktop.Players
{
    public class RowViewSelectionChangedEventArgs : EventArgs
    {
        public RowViewSelectionChangedEventArgs(RowViewCollection selection) { Selection = selection; }
        public RowViewCollection Selection { get; }
        public bool HasSelection => Selection != null && Selection.Count > 0;
    }

    public class ActiveModelView
    {
        public ActiveModelView(ModelView view) { ModelView = view; }
        public ModelView ModelView { get; }
        public ModelView View => ModelView;
    }

    public class SingleModelPlayer
    {
        readonly Dictionary<Guid, List<IPaletteModule>> palettes = new Dictionary<Guid, List<IPaletteModule>>();

        public SingleModelPlayer(Model model, ModelView view)
        {
            ActiveModel = model;
            ActiveModelView = new ActiveModelView(view);
            palettes[palette3DBase.PaletteTypeId] = new List<IPaletteModule> { new palette3DBase(view) };
        }

        public Model ActiveModel { get; }
        public ActiveModelView ActiveModelView { get; }
        public RowViewCollection RowViewSelection { get; private set; }
        public List<string> SentMessages { get; } = new List<string>();
        public event Action<SingleModelPlayer, RowViewSelectionChangedEventArgs> RowViewSelectionChanged;

        public void OpenWorkspace(Guid id) => Editor.Desktop.Common.Broker.Frame.Workspace.Open(id);
        public void SendMessage(string message) => SentMessages.Add(message);

        public ReadOnlyCollection<IPaletteModule> GetPaletteInstances(Guid paletteType) =>
            (palettes.TryGetValue(paletteType, out var list) ? list : new List<IPaletteModule>()).AsReadOnly();

        /// <summary>Host side: a new row selection, announced to the listeners.</summary>
        public void SetRowViewSelection(RowViewCollection rows)
        {
            RowViewSelection = rows;
            RowViewSelectionChanged?.Invoke(this, new RowViewSelectionChangedEventArgs(rows));
        }
    }
}

namespace Datacubist.simplebim.Developer.Desktop.Ribbon
{
    public interface IWithRibbonTabs
    {
        List<RibbonTab> GetRibbonTabs();
        void RibbonTabClick(string key);
        void RibbonToolClick(string tabKey, string toolKey);
    }

    public enum RibbonButtonSize { Small, Large }

    public abstract class RibbonToolBase
    {
        protected RibbonToolBase(string key, string caption) { Key = key; Caption = caption; }
        public string Key { get; }
        public string Caption { get; }
        public bool BeginGroup { get; set; }
        public string ToolTipText { get; set; }
        public bool Enabled { get; set; } = true;
        public Bitmap Image { get; protected set; }
    }

    public class RibbonTab
    {
        public RibbonTab(string key, string caption) { Key = key; Caption = caption; }
        public string Key { get; }
        public string Caption { get; }
        public List<RibbonGroup> Groups { get; } = new List<RibbonGroup>();
    }

    public class RibbonGroup
    {
        public RibbonGroup(string key, string caption) { Key = key; Caption = caption; }
        public string Key { get; }
        public string Caption { get; }
        public List<RibbonToolBase> Tools { get; } = new List<RibbonToolBase>();
    }

    public class RibbonButton : RibbonToolBase
    {
        public RibbonButton(string key, string caption, RibbonButtonSize size, bool isMenu, Bitmap image) : base(key, caption) { Image = image; }
        public List<RibbonMenuItem> MenuItems { get; } = new List<RibbonMenuItem>();
    }

    public class RibbonMenuItem : RibbonToolBase { public RibbonMenuItem(string key, string caption, bool b) : base(key, caption) { } }

    public class RibbonOption
    {
        public RibbonOption(string key, string caption) { Key = key; Caption = caption; }
        public string Key { get; }
        public string Caption { get; }
    }

    public class RibbonOptionSet : RibbonToolBase
    {
        public RibbonOptionSet(string key, string selectedKey) : base(key, key) { SelectedKey = selectedKey; }
        public string SelectedKey { get; set; }
        public List<RibbonOption> Options { get; } = new List<RibbonOption>();
    }

    public class RibbonToggleButton : RibbonToolBase
    {
        public RibbonToggleButton(string key, string caption, string offCaption, RibbonButtonSize size, Bitmap image, Bitmap offImage, bool isChecked) : base(key, caption)
        { Image = image; IsChecked = isChecked; }
        public bool IsChecked { get; set; }
        public bool IsOn => IsChecked;
    }

    public class RibbonTextBox : RibbonToolBase
    {
        public RibbonTextBox(string key, string caption) : base(key, caption) { }
        public int InitialWidth { get; set; }
        public string Text { get; set; }
        public char PasswordChar { get; set; }
        public bool Mask { get; set; } = true;
    }

    public class RibbonCheckBox : RibbonToolBase
    {
        bool isChecked;
        public RibbonCheckBox(string key, string caption) : base(key, caption) { }
        public event Action<RibbonCheckBox, EventArgs> CheckedChanged;

        public bool Checked
        {
            get => isChecked;
            set { isChecked = value; CheckedChanged?.Invoke(this, EventArgs.Empty); }
        }
    }
}

namespace Datacubist.simplebim.Developer.Desktop.Workspace
{
    public interface IWorkspaceModule : IModule { WorkspaceLayoutBase Layout { get; } }

    public abstract class WorkspaceLayoutBase { }

    public class WorkspaceExtents { public int RelativeExtent { get; set; } }

    public class WorkspaceArea
    {
        public List<WorkspacePalettePanel> Panels { get; } = new List<WorkspacePalettePanel>();
        public WorkspaceExtents InitialExtents { get; } = new WorkspaceExtents();
    }

    public class SimpleWorkspaceLayout : WorkspaceLayoutBase
    {
        public SimpleWorkspaceLayout(Guid defaultPalette, string paletteModel) { DefaultPalette = defaultPalette; PaletteModel = paletteModel; }
        public Guid DefaultPalette { get; }
        public string PaletteModel { get; }
        public ModuleConfiguration CanvasConfiguration { get; } = new ModuleConfiguration();
        public WorkspaceArea AreaLeft { get; } = new WorkspaceArea();
        public WorkspaceArea AreaRight { get; } = new WorkspaceArea();
    }

    public class WorkspacePalettePanel
    {
        public WorkspacePalettePanel(int size, Guid paletteType) { Size = size; PaletteType = paletteType; }
        public int Size { get; }
        public Guid PaletteType { get; }
        public ModuleConfiguration PaletteConfiguration { get; } = new ModuleConfiguration();
        public SettingsNode PaletteSettings { get; set; }
    }
}

namespace Datacubist.simplebim.Editor.Desktop.Common
{
    public static class Broker
    {
        static Frame frame;
        public static Frame Frame => frame ?? (frame = new Frame());
    }

    /// <summary>The host's main window.</summary>
    public class Frame : Form
    {
        public FrameWorkspace Workspace { get; } = new FrameWorkspace();
        public ModuleLoader ModuleLoader { get; } = new ModuleLoader();
    }

    public class FrameWorkspace
    {
        public bool WorkspaceIsOpen { get; private set; }
        public Guid WorkspaceGuid { get; private set; }
        public void Open(Guid id) { WorkspaceIsOpen = true; WorkspaceGuid = id; }
    }

    public class DesktopAddonInfo
    {
        public DesktopAddonInfo(Developer.Desktop.IDesktopAddonModule addon) { Addon = addon; Version = addon.GetType().Assembly.GetName().Version; }
        public Developer.Desktop.IDesktopAddonModule Addon { get; }
        public Version Version { get; }
    }

    public class ModuleLoader
    {
        readonly Dictionary<Guid, DesktopAddonInfo> addons = new Dictionary<Guid, DesktopAddonInfo>();
        public void Load(Developer.Desktop.IDesktopAddonModule addon) => addons[addon.Guid] = new DesktopAddonInfo(addon);
        public DesktopAddonInfo GetDesktopAddonInfo(Guid id) => addons.TryGetValue(id, out var info) ? info : null;
    }
}

namespace Datacubist.simplebim.Editor.Desktop.Modules.Basic
{
    public class TableViewEditor : TableView { public TableViewEditor(ModelView model, Table modelTable) : base(model, modelTable) { } }

    public class ModelViewEditorBase : ModelView
    {
        protected SingleModelPlayer _modelPlayer;
        protected PickSolverCollection _pickSolvers;
        protected List<RibbonGroup> _ribbonGroups = new List<RibbonGroup>();

        public PickSolverCollection PickSolvers => _pickSolvers;
        public List<RibbonGroup> RibbonGroups => _ribbonGroups;
        public bool HasDefaultHierarchy { get; private set; }

        /// <summary>Host side: a click on a group tool; undo and redo are the base's own.</summary>
        public bool ClickGroupTool(string key) => HandleRibbonToolClick(key) || key == "Undo" || key == "Redo";

        protected SingleModelPlayer AppPlayer => _modelPlayer;
        protected string ConfigLabel => GetType().Name;
        protected string ModuleError => "Module error";
        protected string ModuleSettings => "Module settings";
        protected RibbonButton CreateUndoButton() => new RibbonButton("Undo", "Undo", RibbonButtonSize.Large, false, null);
        protected RibbonButton CreateRedoButton() => new RibbonButton("Redo", "Redo", RibbonButtonSize.Large, false, null);
        protected void CreateDefaultHierarchy() => HasDefaultHierarchy = true;
        protected string GetModelName(Model model) => model.Name;
        protected bool RowHasReferenceGeometry(Row row) => row.HasReferenceGeometry;
        protected virtual bool HandleRibbonToolClick(string key) => false;
    }
}
