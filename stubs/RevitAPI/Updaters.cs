// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// dynamic model updaters. A transaction's Commit hands what it added, changed and deleted to every
// registered updater whose triggers match, in change-priority order, with the updater's add-in as
// the application's ActiveAddInId while it runs. What an updater changes is handed on, in a further
// round, to the other updaters.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public partial class AddInId
    {
        readonly Guid guid;
        public AddInId(Guid val) { guid = val; }
        public Guid GetGUID() => guid;
        public override bool Equals(object obj) => obj is AddInId a && a.guid == guid;
        public override int GetHashCode() => guid.GetHashCode();
    }

    public partial class UpdaterId
    {
        readonly AddInId addIn;
        readonly Guid guid;
        public UpdaterId(AddInId addInId, Guid updaterGuid) { addIn = addInId; guid = updaterGuid; }
        public AddInId GetAddInId() => addIn;
        public override bool Equals(object obj) => obj is UpdaterId u && u.guid == guid && Equals(u.addIn, addIn);
        public override int GetHashCode() => guid.GetHashCode();
    }

    public interface IUpdater
    {
        void Execute(UpdaterData data);
        UpdaterId GetUpdaterId();
        ChangePriority GetChangePriority();
        string GetUpdaterName();
        string GetAdditionalInformation();
    }

    // What an updater triggers on: the element was added, was deleted, or changed in any way.
    public partial class ChangeType
    {
        internal enum Kind { Addition, Deletion, Any }
        readonly Kind kind;
        ChangeType(Kind kind) { this.kind = kind; }
        internal static readonly ChangeType Addition = new ChangeType(Kind.Addition), Deletion = new ChangeType(Kind.Deletion), Any = new ChangeType(Kind.Any);
        internal bool Matches(Element e, Delta d) =>
            (kind == Kind.Addition ? d.added : kind == Kind.Deletion ? d.deleted : d.modified).Contains(e);
    }

    public partial class UpdaterData
    {
        readonly Document doc;
        readonly Delta delta;
        readonly List<(ElementFilter filter, ChangeType change)> triggers;
        internal UpdaterData(Document doc, Delta delta, List<(ElementFilter, ChangeType)> triggers) { this.doc = doc; this.delta = delta; this.triggers = triggers; }
        ICollection<ElementId> Matching(List<Element> from) =>
            from.Where(e => triggers.Any(t => t.filter.Passes(e) && t.change.Matches(e, delta))).Select(e => e.Id).ToList();
        public Document GetDocument() => doc;
        public ICollection<ElementId> GetAddedElementIds() => Matching(delta.added);
        public ICollection<ElementId> GetModifiedElementIds() => Matching(delta.modified);
        public ICollection<ElementId> GetDeletedElementIds() => Matching(delta.deleted);
    }

    public static partial class UpdaterRegistry
    {
        // An updater is kept under the id it gave when it was registered.
        class Registration
        {
            internal IUpdater updater;
            internal UpdaterId id;
            internal readonly List<(ElementFilter filter, ChangeType change)> triggers = new List<(ElementFilter, ChangeType)>();
        }
        static readonly List<Registration> registered = new List<Registration>();

        static Registration Find(UpdaterId id) => registered.FirstOrDefault(r => r.id.Equals(id))
            ?? throw new ArgumentException("The updater is not registered.");

        public static void RegisterUpdater(IUpdater updater, bool isOptional)
        {
            if (IsUpdaterRegistered(updater.GetUpdaterId())) throw new ArgumentException("The updater is already registered.");
            registered.Add(new Registration { updater = updater, id = updater.GetUpdaterId() });
        }
        static bool IsUpdaterRegistered(UpdaterId id) => registered.Any(r => r.id.Equals(id));

        public static void AddTrigger(UpdaterId id, ElementFilter filter, ChangeType change) => Find(id).triggers.Add((filter, change));

        // Called by Transaction.Commit with everything the transaction changed.
        internal static void Run(Document doc, Delta changes)
        {
            var rounds = new List<(Delta delta, Registration from)> { (changes, null) };
            for (int round = 0; round < 10 && rounds.Count > 0; round++)
            {
                var next = new List<(Delta, Registration)>();
                foreach (var (delta, from) in rounds)
                    foreach (var r in registered.OrderBy(r => r.updater.GetChangePriority()).ToList())
                    {
                        if (r == from) continue;
                        var triggers = r.triggers;
                        var all = delta.added.Concat(delta.modified).Concat(delta.deleted);
                        if (!all.Any(e => triggers.Any(t => t.filter.Passes(e) && t.change.Matches(e, delta)))) continue;
                        var made = new Delta();
                        var outer = doc.delta;
                        var addIn = doc.app.ActiveAddInId;
                        doc.delta = made;
                        doc.app.ActiveAddInId = r.id.GetAddInId();
                        try { r.updater.Execute(new UpdaterData(doc, delta, triggers)); }
                        catch (Exception ex) { System.Diagnostics.Trace.WriteLine("Updater " + r.updater.GetUpdaterName() + " failed: " + ex); }
                        finally { doc.delta = outer; doc.app.ActiveAddInId = addIn; }
                        if (!made.Empty) next.Add((made, r));
                    }
                rounds = next;
            }
        }
    }
}
