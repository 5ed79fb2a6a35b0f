// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the user interface side. A host makes `new UIControlledApplication(app)` for an add-in's
// OnStartup and `new UIApplication(app)` for commands and external events. The ribbon is recorded
// in the static registry Autodesk.Windows.ComponentManager.Ribbon (tabs, their panels and buttons;
// a tab can be enabled, disabled and made the active one). TaskDialog shows a WinForms message box,
// unless a DialogBoxShowing handler answers it with OverrideResult. ExternalEvent.Raise queues the
// handler; the host runs the queue with ExternalEvent.ExecutePending(uiApplication).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using MessageBox = System.Windows.Forms.MessageBox;
using MessageBoxButtons = System.Windows.Forms.MessageBoxButtons;
using DialogResult = System.Windows.Forms.DialogResult;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalCommand { Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements); }
    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }
    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public partial class ExternalCommandData
    {
        public ExternalCommandData(UIApplication application) { Application = application; }
        public UIApplication Application { get; }
    }

    public partial class UIApplication
    {
        public UIApplication(Autodesk.Revit.ApplicationServices.Application application) { Application = application; }
        public Autodesk.Revit.ApplicationServices.Application Application { get; }
        public AddInId ActiveAddInId => Application.ActiveAddInId;
        public UIDocument ActiveUIDocument => Application.active == null ? null : new UIDocument(Application.active);
        public UIDocument OpenAndActivateDocument(ModelPath modelPath, OpenOptions openOptions, bool detachAndPrompt) =>
            new UIDocument(Application.active = Application.OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath)));
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => TaskDialog.showing += value; remove => TaskDialog.showing -= value; }
    }

    public partial class UIDocument
    {
        public UIDocument(Document document) { Document = document; }
        public Document Document { get; }
    }

    public partial class UIControlledApplication
    {
        public UIControlledApplication(Autodesk.Revit.ApplicationServices.Application application, AddInId addInId = null)
        {
            ActiveAddInId = addInId ?? new AddInId(Guid.NewGuid());
            if (application.ActiveAddInId == null) application.ActiveAddInId = ActiveAddInId;
            ControlledApplication = new Autodesk.Revit.ApplicationServices.ControlledApplication(application);
        }
        public Autodesk.Revit.ApplicationServices.ControlledApplication ControlledApplication { get; }
        public AddInId ActiveAddInId { get; }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => TaskDialog.showing += value; remove => TaskDialog.showing -= value; }

        static Autodesk.Windows.RibbonControl Ribbon => Autodesk.Windows.ComponentManager.Ribbon;
        public void CreateRibbonTab(string tabName)
        {
            if (string.IsNullOrEmpty(tabName) || Ribbon.FindTab(tabName) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("Tab " + tabName + " already exists or has no name.");
            Ribbon.Tabs.Add(new Autodesk.Windows.RibbonTab { Id = tabName, Title = tabName });
        }
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            var tab = Ribbon.FindTab(tabName) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("No tab " + tabName + ".");
            if (tab.Panels.Any(p => p.Name == panelName)) throw new Autodesk.Revit.Exceptions.ArgumentException("Panel " + panelName + " already exists in " + tabName + ".");
            var panel = new RibbonPanel(panelName);
            tab.Panels.Add(panel);
            return panel;
        }
        public List<RibbonPanel> GetRibbonPanels(string tabName) => Ribbon.FindTab(tabName)?.Panels.ToList() ?? new List<RibbonPanel>();

        readonly Dictionary<Guid, DockablePane> panes = new Dictionary<Guid, DockablePane>();
        public DockablePane GetDockablePane(DockablePaneId id)
        {
            if (!panes.TryGetValue(id.Guid, out var pane)) panes[id.Guid] = pane = new DockablePane();
            return pane;
        }
    }

    public partial class DockablePaneId
    {
        public DockablePaneId(Guid guid) { Guid = guid; }
        public Guid Guid { get; }
    }
    public partial class DockablePane
    {
        bool shown;
        public bool IsShown() => shown;
        public void Hide() => shown = false;
    }

    public enum ContextualHelpType { None, Url, ChmFile, ContextId }
    public partial class ContextualHelp
    {
        readonly ContextualHelpType type;
        readonly string path;
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { type = helpType; path = helpPath; }
    }

    public abstract partial class RibbonItemData
    {
        internal RibbonItemData(string name) { Name = name; }
        public string Name { get; }
        public string Text { get; set; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public Image ToolTipImage { get; set; }
        internal ContextualHelp help;
        public void SetContextualHelp(ContextualHelp contextualHelp) => help = contextualHelp;
        internal abstract RibbonItem Make();
    }
    public abstract partial class ButtonData : RibbonItemData
    {
        internal ButtonData(string name, string text) : base(name) { Text = text; }
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
    }
    public partial class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text) { AssemblyName = assemblyName; ClassName = className; }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
        internal override RibbonItem Make() => new PushButton(this);
    }

    public abstract partial class RibbonItem
    {
        internal RibbonItem(RibbonItemData data)
        {
            Name = data.Name; ToolTip = data.ToolTip; LongDescription = data.LongDescription; ToolTipImage = data.ToolTipImage; help = data.help;
        }
        internal ContextualHelp help;
        public string Name { get; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public Image ToolTipImage { get; set; }
        public void SetContextualHelp(ContextualHelp contextualHelp) => help = contextualHelp;
    }
    public abstract partial class RibbonButton : RibbonItem
    {
        internal RibbonButton(ButtonData data) : base(data) { Image = data.Image; LargeImage = data.LargeImage; }
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
    }
    public partial class PushButton : RibbonButton
    {
        internal PushButton(PushButtonData data) : base(data) { AssemblyName = data.AssemblyName; ClassName = data.ClassName; }
        public string AssemblyName { get; }
        public string ClassName { get; }
    }

    public partial class RibbonPanel
    {
        internal readonly List<RibbonItem> items = new List<RibbonItem>();
        internal RibbonPanel(string name) { Name = name; }
        public string Name { get; }
        public RibbonItem AddItem(RibbonItemData itemData)
        {
            if (items.Any(i => i.Name == itemData.Name)) throw new Autodesk.Revit.Exceptions.ArgumentException("Item " + itemData.Name + " already exists in the panel.");
            var item = itemData.Make();
            items.Add(item);
            return item;
        }
    }

    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Retry = 4, Yes = 6, No = 7, Close = 8 }
    [Flags]
    public enum TaskDialogCommonButtons { None = 0, Ok = 1, Yes = 2, No = 4, Cancel = 8, Retry = 16, Close = 32 }

    public partial class TaskDialog
    {
        internal static EventHandler<DialogBoxShowingEventArgs> showing;

        public static TaskDialogResult Show(string title, string mainInstruction) => Show(title, mainInstruction, TaskDialogCommonButtons.Close);
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons)
        {
            var args = new TaskDialogShowingEventArgs(title, mainInstruction);
            showing?.Invoke(null, args);
            if (args.result != null) return (TaskDialogResult)args.result.Value;
            MessageBoxButtons boxButtons =
                buttons.HasFlag(TaskDialogCommonButtons.Yes) ? (buttons.HasFlag(TaskDialogCommonButtons.Cancel) ? MessageBoxButtons.YesNoCancel : MessageBoxButtons.YesNo)
                : buttons.HasFlag(TaskDialogCommonButtons.Retry) ? MessageBoxButtons.RetryCancel
                : buttons.HasFlag(TaskDialogCommonButtons.Cancel) ? MessageBoxButtons.OKCancel : MessageBoxButtons.OK;
            switch (MessageBox.Show(mainInstruction, title, boxButtons))
            {
                case DialogResult.Yes: return TaskDialogResult.Yes;
                case DialogResult.No: return TaskDialogResult.No;
                case DialogResult.Cancel: return TaskDialogResult.Cancel;
                case DialogResult.Retry: return TaskDialogResult.Retry;
                default: return buttons.HasFlag(TaskDialogCommonButtons.Ok) ? TaskDialogResult.Ok : TaskDialogResult.Close;
            }
        }
    }

    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }
    public partial class ExternalEvent : IDisposable
    {
        static readonly List<ExternalEvent> raised = new List<ExternalEvent>();
        readonly IExternalEventHandler handler;
        ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }
        public static ExternalEvent Create(IExternalEventHandler handler) => new ExternalEvent(handler);
        public ExternalEventRequest Raise()
        {
            lock (raised)
            {
                if (raised.Contains(this)) return ExternalEventRequest.Pending;
                raised.Add(this);
                return ExternalEventRequest.Accepted;
            }
        }
        public void Dispose() { lock (raised) raised.Remove(this); }

        // For the host: runs the handlers of the raised events once each, as Revit does when idle.
        public static int ExecutePending(UIApplication app)
        {
            List<ExternalEvent> due;
            lock (raised) { due = raised.ToList(); raised.Clear(); }
            foreach (var e in due) e.handler.Execute(app);
            return due.Count;
        }
    }
}

namespace Autodesk.Revit.DB
{
    public partial class ElementSet : System.Collections.Generic.IEnumerable<Element>
    {
        readonly List<Element> items = new List<Element>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public bool Insert(Element element) { if (items.Contains(element)) return false; items.Add(element); return true; }
        public IEnumerator<Element> GetEnumerator() => items.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => items.GetEnumerator();
    }
}

namespace Autodesk.Revit.UI.Events
{
    public partial class DialogBoxShowingEventArgs : Autodesk.Revit.DB.Events.RevitAPIEventArgs
    {
        internal int? result;
        internal DialogBoxShowingEventArgs(string dialogId) { DialogId = dialogId; }
        public string DialogId { get; }
        public bool OverrideResult(int resultCode) { result = resultCode; return true; }
    }
    public partial class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
    {
        internal TaskDialogShowingEventArgs(string title, string message) : base(title) { Message = message; }
        public string Message { get; }
    }
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Automatic, Manual, ReadOnly }
    public enum RegenerationOption { Automatic, Manual }
    public enum JournalingMode { UsingCommandData, NoCommandData }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class TransactionAttribute : Attribute { public TransactionAttribute(TransactionMode mode) { Mode = mode; } public TransactionMode Mode { get; } }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class RegenerationAttribute : Attribute { public RegenerationAttribute(RegenerationOption option) { Option = option; } public RegenerationOption Option { get; } }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class JournalingAttribute : Attribute { public JournalingAttribute(JournalingMode mode) { Mode = mode; } public JournalingMode Mode { get; } }
}

namespace Autodesk.Windows
{
    // The ribbon of the running Revit: the tabs the add-ins created, with their panels.
    public static partial class ComponentManager
    {
        public static RibbonControl Ribbon { get; } = new RibbonControl();
    }
    public partial class RibbonControl
    {
        public List<RibbonTab> Tabs { get; } = new List<RibbonTab>();
        public RibbonTab ActiveTab { get; set; }
        public RibbonTab FindTab(string id) => Tabs.FirstOrDefault(t => t.Id == id);
    }
    public partial class RibbonTab
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public bool IsEnabled { get; set; } = true;
        public bool IsVisible { get; set; } = true;
        public bool IsActive
        {
            get => ComponentManager.Ribbon.ActiveTab == this;
            set { if (value) ComponentManager.Ribbon.ActiveTab = this; else if (IsActive) ComponentManager.Ribbon.ActiveTab = null; }
        }
        public List<Autodesk.Revit.UI.RibbonPanel> Panels { get; } = new List<Autodesk.Revit.UI.RibbonPanel>();
    }
}
