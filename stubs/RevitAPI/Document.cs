// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// documents and transactions. A document holds its elements by id; every change needs an open
// transaction, which journals the elements it touches so RollBack restores them. Commit runs the
// matching updaters, then the failure checks and the transaction's failures preprocessor.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public partial class Document
    {
        internal readonly SortedDictionary<int, Element> elements = new SortedDictionary<int, Element>();
        internal readonly Application app;
        internal string guid = Guid.NewGuid().ToString();
        internal int nextId = 1;
        internal bool loading;
        internal Transaction openTx;
        internal Delta delta;
        internal ElementId activeViewId;
        internal bool linked;

        internal Document(Application app, bool isFamily) { this.app = app; IsFamilyDocument = isFamily; }

        public Application Application => app;
        public bool IsFamilyDocument { get; }
        public bool IsModified { get; internal set; }
        public string PathName { get; internal set; } = "";
        public string Title { get; internal set; } = "";
        public ProjectInfo ProjectInformation => elements.Values.OfType<ProjectInfo>().FirstOrDefault();
        public ProjectLocation ActiveProjectLocation => elements.Values.OfType<ProjectLocation>().FirstOrDefault();
        /// <summary>
        /// When no view has been set, this falls back to the first non-template view. Revit gives
        /// null for a document that has no active view.
        /// </summary>
        public View ActiveView => GetElement(activeViewId) as View ?? elements.Values.OfType<View>().FirstOrDefault(v => !v.IsTemplate);
        public Creation.Document Create => new Creation.Document(this);
        public Creation.FamilyItemFactory FamilyCreate => IsFamilyDocument ? new Creation.FamilyItemFactory(this) : null;
        public Family OwnerFamily => IsFamilyDocument ? elements.Values.OfType<Family>().FirstOrDefault() : null;
        public FamilyManager FamilyManager => IsFamilyDocument ? new FamilyManager(OwnerFamily) : null;

        public Element GetElement(ElementId id) => id != null && elements.TryGetValue(id.IntegerValue, out var e) ? e : null;

        internal T Add<T>(T element) where T : Element
        {
            if (!loading) Require();
            element.doc = this;
            element.deleted = false;
            if (element.id == null) element.id = new ElementId(nextId++);
            else nextId = Math.Max(nextId, element.id.IntegerValue + 1);
            elements[element.id.IntegerValue] = element;
            if (!loading) { openTx.journal.Added(element); delta?.Added(element); }
            return element;
        }

        internal void Modified(Element element)
        {
            if (loading) return;
            Require();
            openTx.journal.Changed(element);
            delta?.Changed(element);
        }

        void Require()
        {
            if (linked) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is read-only.");
            if (openTx == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("No transaction is open: the document cannot be changed.");
        }

        public ICollection<ElementId> Delete(ElementId elementId)
        {
            var element = GetElement(elementId) ?? throw new ArgumentException("The element does not exist in the document.");
            Require();
            var gone = new List<Element>();
            Collect(element, gone);
            foreach (var e in gone)
            {
                openTx.journal.Deleted(e);
                delta?.Deleted(e);
                elements.Remove(e.id.IntegerValue);
                e.deleted = true;
                if (e is RevitLinkType link) app.LinkDocument(link.path, false);
            }
            return gone.Select(e => e.Id).ToList();
        }
        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            var all = new List<ElementId>();
            foreach (var id in elementIds.ToList())
                if (GetElement(id) != null) all.AddRange(Delete(id));
            return all;
        }

        // An element takes with it what depends on it: a family its types, a type its instances,
        // a level or view what sits on it, a group its members.
        void Collect(Element e, List<Element> gone)
        {
            if (gone.Contains(e)) return;
            gone.Add(e);
            foreach (var d in elements.Values.ToList())
            {
                var depends = d.typeId == e.id || d.levelId == e.id || d.ownerViewId == e.id
                    || d is FamilySymbol s && s.familyId == e.id || e is Group g && g.members.Contains(d.id);
                if (depends) Collect(d, gone);
            }
        }

        /// <summary>
        /// This only checks that the document can be changed; the stub has nothing to recompute. In
        /// Revit, Regenerate updates the model's geometry and derived values.
        /// </summary>
        public void Regenerate() => Require();

        internal XYZ ReferencePoint(Reference reference)
        {
            if (reference.Geometry is PlanarFace f) return f.Origin;
            if (reference.Geometry is Plane p) return p.Origin;
            var e = GetElement(reference.ElementId);
            if (e is Level level) return new XYZ(0, 0, level.Elevation);
            if (e?.curve != null) return e.curve.GetEndPoint(0);
            if (e?.point != null) return e.point;
            return e != null && e.GetBox(out var a, out var b) ? (a + b) / 2 : XYZ.Zero;
        }

        internal void EraseEntities(Schema schema)
        {
            foreach (var e in elements.Values.Where(e => e.entities.Any(x => x.SchemaGUID == schema.GUID)).ToList())
            {
                if (openTx != null) e.Touch();
                e.entities.RemoveAll(x => x.SchemaGUID == schema.GUID);
            }
        }
        public void EraseSchemaAndAllEntities(Schema schema)
        {
            EraseEntities(schema);
            lock (Schema.registry) Schema.registry.Remove(schema.GUID);
        }

        public void Save()
        {
            if (string.IsNullOrEmpty(PathName)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document has never been saved.");
            NoTransaction();
            // No DocumentSaving pre-event is raised before writing, unlike Revit, so a Save here
            // cannot be cancelled by a handler.
            ModelFile.Write(this, PathName);
            IsModified = false;
            app.Raise(app.documentSaved, new Events.DocumentSavedEventArgs(this));
        }
        public void SaveAs(string filepath) => SaveAs(filepath, new SaveAsOptions());
        public void SaveAs(string filepath, SaveAsOptions options)
        {
            NoTransaction();
            // The pre-event args carry no target path here; Revit's DocumentSavingAsEventArgs
            // exposes the PathName being saved to.
            if (app.Raise(app.documentSavingAs, new Events.DocumentSavingAsEventArgs())) throw new OperationCanceledException("Save As was cancelled.");
            if (File.Exists(filepath) && !options.OverwriteExistingFile) throw new ArgumentException("The file already exists: " + filepath);
            ModelFile.Write(this, filepath);
            // No post-event follows the write here; Revit raises DocumentSavedAs once a save-as
            // ends.
            PathName = filepath;
            Title = ModelFile.NameOf(filepath);
            IsModified = false;
        }
        public bool Close() => Close(true);
        public bool Close(bool saveModified)
        {
            NoTransaction();
            if (saveModified && IsModified && PathName != "") Save();
            // Any document closes here, the active one included, and no DocumentClosing pre-event
            // is raised. Revit refuses, with an exception, to close the active document from the
            // API.
            app.Remove(this);
            app.Raise(app.documentClosed, new Events.DocumentClosedEventArgs());
            return true;
        }
        void NoTransaction()
        {
            if (openTx != null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document has an open transaction.");
        }
    }

    public partial class SaveAsOptions
    {
        public bool OverwriteExistingFile { get; set; }
    }

    public partial class DocumentSet
    {
        readonly List<Document> items = new List<Document>();
        public int Size => items.Count;
        internal void Insert(Document document) => items.Add(document);
    }

    // What one transaction (or one updater run) added, changed and deleted.
    internal class Delta
    {
        internal readonly List<Element> added = new List<Element>();
        internal readonly List<Element> modified = new List<Element>();
        internal readonly List<Element> deleted = new List<Element>();
        internal bool Empty => added.Count + modified.Count + deleted.Count == 0;
        internal virtual void Added(Element e) => added.Add(e);
        internal virtual void Changed(Element e)
        {
            if (!added.Contains(e) && !modified.Contains(e)) modified.Add(e);
        }
        internal virtual void Deleted(Element e)
        {
            modified.Remove(e);
            if (!added.Remove(e)) deleted.Add(e);
        }
    }

    internal class Journal : Delta
    {
        internal readonly Dictionary<Element, Element> before = new Dictionary<Element, Element>();
        internal override void Changed(Element e)
        {
            if (!added.Contains(e) && !before.ContainsKey(e)) before[e] = e.Snapshot();
            base.Changed(e);
        }
        internal override void Deleted(Element e)
        {
            if (!added.Contains(e) && !before.ContainsKey(e)) before[e] = e.Snapshot();
            base.Deleted(e);
        }
        internal void Undo(Document doc)
        {
            foreach (var e in added) { doc.elements.Remove(e.id.IntegerValue); e.deleted = true; }
            foreach (var kv in before)
            {
                kv.Key.Restore(kv.Value);
                doc.elements[kv.Key.id.IntegerValue] = kv.Key;
            }
        }
    }

    public partial class Transaction : IDisposable
    {
        readonly Document doc;
        string name;
        TransactionStatus status = TransactionStatus.Uninitialized;
        FailureHandlingOptions options = new FailureHandlingOptions();
        internal Journal journal;

        public Transaction(Document document) : this(document, "") { }
        public Transaction(Document document, string name) { doc = document; this.name = name; }
        public bool HasStarted() => status != TransactionStatus.Uninitialized;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;
        public FailureHandlingOptions GetFailureHandlingOptions() => options;
        public void SetFailureHandlingOptions(FailureHandlingOptions options) => this.options = options;

        public TransactionStatus Start(string name) { this.name = name; return Start(); }
        /// <summary>
        /// An empty name is accepted here. Revit's Start throws when the transaction has no name,
        /// so code that passes this stub with a nameless transaction can still fail in Revit.
        /// </summary>
        public TransactionStatus Start()
        {
            if (status == TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already been started.");
            if (doc.openTx != null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("Another transaction is already open in the document.");
            if (doc.linked) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The document is read-only.");
            journal = new Journal();
            doc.openTx = this;
            return status = TransactionStatus.Started;
        }

        public TransactionStatus Commit()
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started or has already ended.");
            UpdaterRegistry.Run(doc, journal);
            var failures = FailureCheck.Find(doc, journal);
            if (failures.Count > 0)
            {
                var accessor = new FailuresAccessor(doc, failures);
                var result = options.preprocessor?.PreprocessFailures(accessor) ?? FailureProcessingResult.Continue;
                if (result == FailureProcessingResult.ProceedWithRollBack || accessor.UnresolvedErrors) return RollBack();
            }
            doc.openTx = null;
            doc.IsModified |= !journal.Empty;
            return status = TransactionStatus.Committed;
        }

        public TransactionStatus RollBack()
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started or has already ended.");
            journal.Undo(doc);
            doc.openTx = null;
            return status = TransactionStatus.RolledBack;
        }

        public void Dispose()
        {
            if (status == TransactionStatus.Started) RollBack();
        }
    }

    public partial class FailureHandlingOptions
    {
        internal IFailuresPreprocessor preprocessor;
        public FailureHandlingOptions SetFailuresPreprocessor(IFailuresPreprocessor preprocessor) { this.preprocessor = preprocessor; return this; }
    }

    public interface IFailuresPreprocessor
    {
        FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor);
    }

    public partial class FailureDefinitionId { }

    public partial class FailureMessageAccessor
    {
        readonly FailureDefinitionId id;
        readonly string text;
        readonly FailureSeverity severity;
        readonly List<ElementId> failing;
        internal FailureMessageAccessor(FailureDefinitionId id, FailureSeverity severity, string text, List<ElementId> failing) { this.id = id; this.severity = severity; this.text = text; this.failing = failing; }
        public FailureDefinitionId GetFailureDefinitionId() => id;
        public string GetDescriptionText() => text;
        public FailureSeverity GetSeverity() => severity;
        public ICollection<ElementId> GetFailingElementIds() => failing.ToList();
    }

    public partial class FailuresAccessor
    {
        readonly Document doc;
        readonly List<FailureMessageAccessor> messages;
        internal FailuresAccessor(Document doc, List<FailureMessageAccessor> messages) { this.doc = doc; this.messages = messages; }
        public IList<FailureMessageAccessor> GetFailureMessages() => messages.ToList();
        public void DeleteWarning(FailureMessageAccessor failure)
        {
            if (failure.GetSeverity() != FailureSeverity.Warning) throw new ArgumentException("The failure is not a warning.");
            messages.Remove(failure);
        }
        // Deleting the failing elements resolves the failures they caused.
        public void DeleteElements(IList<ElementId> idsToDelete)
        {
            doc.Delete(idsToDelete.Distinct().ToList());
            messages.RemoveAll(m => m.GetFailingElementIds().All(id => doc.GetElement(id) == null));
        }
        internal bool UnresolvedErrors => messages.Any(m => m.GetSeverity() >= FailureSeverity.Error);
    }

    // The stand-in's own model checks, run on what a transaction added or changed: two instances of
    // one type in one place give a warning; an instance whose top is not above its base is an error.
    internal static class FailureCheck
    {
        internal static readonly FailureDefinitionId Identical = new FailureDefinitionId(), NoHeight = new FailureDefinitionId();
        internal static List<FailureMessageAccessor> Find(Document doc, Delta changes)
        {
            var found = new List<FailureMessageAccessor>();
            foreach (var e in changes.added.Concat(changes.modified).OfType<FamilyInstance>().Where(e => !e.deleted))
            {
                if (!e.GetBox(out var a, out var b)) continue;
                if (b.Z - a.Z <= 1e-9)
                    found.Add(new FailureMessageAccessor(NoHeight, FailureSeverity.Error, "The top of the instance is not above its base.", new List<ElementId> { e.Id }));
                else if (doc.elements.Values.OfType<FamilyInstance>().Any(o => o != e && o.typeId == e.typeId && o.GetBox(out var c, out var d) && c.IsAlmostEqualTo(a, 1e-6) && d.IsAlmostEqualTo(b, 1e-6)
                         && !found.Any(m => m.GetFailingElementIds().Contains(o.Id))))
                    found.Add(new FailureMessageAccessor(Identical, FailureSeverity.Warning, "There are identical instances in the same place.", new List<ElementId> { e.Id }));
            }
            return found;
        }
    }
}
