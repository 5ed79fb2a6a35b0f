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
    public enum Result { Failed = -1, Succeeded = 0 }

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
        public UIDocument ActiveUIDocument => Application.active == null ? null : new UIDocument(Application.active);
        /// <summary>
        /// The open options and the detach flag are ignored in this stub, unlike Revit, which
        /// applies them when it opens the model.
        /// </summary>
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

        static Autodesk.Windows.RibbonControl Ribbon => Autodesk.Windows.ComponentManager.Ribbon;
        public void CreateRibbonTab(string tabName)
        {
            if (string.IsNullOrEmpty(tabName) || Ribbon.FindTab(tabName) != null) throw new ArgumentException("Tab " + tabName + " already exists or has no name.");
            Ribbon.Tabs.Add(new Autodesk.Windows.RibbonTab { Id = tabName, Title = tabName });
        }
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            var tab = Ribbon.FindTab(tabName) ?? throw new ArgumentException("No tab " + tabName + ".");
            if (tab.Panels.Any(p => p.Name == panelName)) throw new ArgumentException("Panel " + panelName + " already exists in " + tabName + ".");
            var panel = new RibbonPanel(panelName);
            tab.Panels.Add(panel);
            return panel;
        }

        readonly Dictionary<DockablePaneId, DockablePane> panes = new Dictionary<DockablePaneId, DockablePane>();
        public DockablePane GetDockablePane(DockablePaneId id)
        {
            if (!panes.TryGetValue(id, out var pane)) panes[id] = pane = new DockablePane();
            return pane;
        }
    }

    public partial class DockablePaneId { }
    public partial class DockablePane
    {
        bool shown;
        public bool IsShown() => shown;
        public void Hide() => shown = false;
    }

    public enum ContextualHelpType { Url }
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
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public Image ToolTipImage { get; set; }
        internal ContextualHelp help;
        public void SetContextualHelp(ContextualHelp contextualHelp) => help = contextualHelp;
        internal abstract RibbonItem Make();
    }
    public abstract partial class ButtonData : RibbonItemData
    {
        /// <summary>
        /// The text is dropped in this stub, so no ribbon item carries a caption, unlike Revit,
        /// which shows it on the button.
        /// </summary>
        internal ButtonData(string name, string text) : base(name) { }
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
    }
    public partial class PushButtonData : ButtonData
    {
        /// <summary>
        /// The assembly name and class name are ignored in this stub, unlike Revit, which keeps
        /// them to load and run the command the button starts.
        /// </summary>
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text) { }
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
        internal PushButton(PushButtonData data) : base(data) { }
    }

    public partial class RibbonPanel
    {
        internal readonly List<RibbonItem> items = new List<RibbonItem>();
        internal RibbonPanel(string name) { Name = name; }
        public string Name { get; }
        public RibbonItem AddItem(RibbonItemData itemData)
        {
            if (items.Any(i => i.Name == itemData.Name)) throw new ArgumentException("Item " + itemData.Name + " already exists in the panel.");
            var item = itemData.Make();
            items.Add(item);
            return item;
        }
    }

    public enum TaskDialogResult { Yes = 6, No = 7, Close = 8 }
    [Flags]
    public enum TaskDialogCommonButtons { Yes = 2, No = 4, Close = 32 }

    public partial class TaskDialog
    {
        internal static EventHandler<DialogBoxShowingEventArgs> showing;

        public static TaskDialogResult Show(string title, string mainInstruction) => Show(title, mainInstruction, TaskDialogCommonButtons.Close);
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons)
        {
            var args = new DialogBoxShowingEventArgs(title);
            showing?.Invoke(null, args);
            if (args.result != null) return (TaskDialogResult)args.result.Value;
            // Only the Yes flag changes the box: any other set of buttons shows OK alone, and an
            // OK press comes back as Close, unlike Revit, whose task dialog shows each requested
            // button.
            switch (MessageBox.Show(mainInstruction, title, buttons.HasFlag(TaskDialogCommonButtons.Yes) ? MessageBoxButtons.YesNo : MessageBoxButtons.OK))
            {
                case DialogResult.Yes: return TaskDialogResult.Yes;
                case DialogResult.No: return TaskDialogResult.No;
                default: return TaskDialogResult.Close;
            }
        }
    }

    public enum ExternalEventRequest { Accepted, Pending }
    public partial class ExternalEvent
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
    public partial class ElementSet { }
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
}

namespace Autodesk.Revit.Attributes
{
    public enum TransactionMode { Manual }
    public enum RegenerationOption { Manual }
    public enum JournalingMode { UsingCommandData, NoCommandData }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class TransactionAttribute : Attribute { public TransactionAttribute(TransactionMode mode) { } }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class RegenerationAttribute : Attribute { public RegenerationAttribute(RegenerationOption option) { } }
    [AttributeUsage(AttributeTargets.Class)]
    public partial class JournalingAttribute : Attribute { public JournalingAttribute(JournalingMode mode) { } }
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
        public bool IsActive
        {
            get => ComponentManager.Ribbon.ActiveTab == this;
            set { if (value) ComponentManager.Ribbon.ActiveTab = this; else if (IsActive) ComponentManager.Ribbon.ActiveTab = null; }
        }
        public List<Autodesk.Revit.UI.RibbonPanel> Panels { get; } = new List<Autodesk.Revit.UI.RibbonPanel>();
    }
}
