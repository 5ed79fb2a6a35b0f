// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the ribbon items that RevitHelper builds beside push buttons: pull-down and split buttons, which
// hold push buttons, and stacks of two or three items in a panel.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.UI
{
    public partial class PulldownButtonData : ButtonData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
        internal override RibbonItem Make() => new PulldownButton(this);
    }

    public partial class SplitButtonData : PulldownButtonData
    {
        public SplitButtonData(string name, string text) : base(name, text) { }
        internal override RibbonItem Make() => new SplitButton(this);
    }

    public partial class PulldownButton : RibbonButton
    {
        internal readonly List<PushButton> buttons = new List<PushButton>();
        internal PulldownButton(PulldownButtonData data) : base(data) { }
        public PushButton AddPushButton(PushButtonData buttonData)
        {
            if (buttons.Any(b => b.Name == buttonData.Name)) throw new System.ArgumentException("Item " + buttonData.Name + " already exists in the button.");
            var button = new PushButton(buttonData);
            buttons.Add(button);
            return button;
        }
    }

    public partial class SplitButton : PulldownButton
    {
        internal SplitButton(SplitButtonData data) : base(data) { }
        public bool IsSynchronizedWithCurrentItem { get; set; } = true;
    }

    public partial class RibbonPanel
    {
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) => new[] { item1, item2 }.Select(AddItem).ToList();
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) => new[] { item1, item2, item3 }.Select(AddItem).ToList();
    }
}
