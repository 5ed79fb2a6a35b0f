// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the application. A host (or a test) makes one with `new Application()`; it opens model files of
// the stand-in's format (see ModelFile.cs) and raises the document events, where a cancelled
// pre-event stops the operation.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.ApplicationServices
{
    public partial class Application
    {
        readonly List<Document> documents = new List<Document>();
        internal Document active;
        internal EventHandler<DocumentOpeningEventArgs> documentOpening;
        internal EventHandler<DocumentOpenedEventArgs> documentOpened;
        internal EventHandler<DocumentSavedEventArgs> documentSaved;
        internal EventHandler<DocumentSavingAsEventArgs> documentSavingAs;
        internal EventHandler<DocumentClosedEventArgs> documentClosed;
        internal EventHandler<FileImportingEventArgs> fileImporting;
        internal EventHandler<ApplicationInitializedEventArgs> applicationInitialized;

        public Application() { }
        /// <summary>
        /// This stub always returns this fixed string, whatever the host; in Revit the property
        /// reports the version of the running product.
        /// </summary>
        public string VersionNumber => "2022";
        public AddInId ActiveAddInId { get; set; }
        public Creation.Application Create => new Creation.Application();
        public DocumentSet Documents
        {
            get { var set = new DocumentSet(); foreach (var d in documents) set.Insert(d); return set; }
        }

        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening { add => documentOpening += value; remove => documentOpening -= value; }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add => documentOpened += value; remove => documentOpened -= value; }
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved { add => documentSaved += value; remove => documentSaved -= value; }
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs { add => documentSavingAs += value; remove => documentSavingAs -= value; }
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed { add => documentClosed += value; remove => documentClosed -= value; }
        public event EventHandler<FileImportingEventArgs> FileImporting { add => fileImporting += value; remove => fileImporting -= value; }
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized { add => applicationInitialized += value; remove => applicationInitialized -= value; }

        // Raises an event with this application as sender; true when a handler cancelled it.
        internal bool Raise<T>(EventHandler<T> handler, T args) where T : RevitAPIEventArgs
        {
            handler?.Invoke(this, args);
            return args.IsCancelled();
        }

        // For the host: Revit is up, raise ApplicationInitialized.
        public void RaiseApplicationInitialized() => Raise(applicationInitialized, new ApplicationInitializedEventArgs());

        // For the host: an import of a file was asked for; false when a handler cancelled it.
        public bool RaiseFileImporting(Document document, string path, string format) =>
            !Raise(fileImporting, new FileImportingEventArgs(path));

        public Document OpenDocumentFile(string fileName)
        {
            var already = documents.FirstOrDefault(d => !d.linked && d.PathName == fileName);
            if (already != null) return active = already;
            if (Raise(documentOpening, new DocumentOpeningEventArgs(fileName))) throw new OperationCanceledException("Opening was cancelled: " + fileName);
            if (!File.Exists(fileName)) throw new FileNotFoundException("The file does not exist: " + fileName);
            var doc = ModelFile.Read(this, fileName);
            Add(doc);
            Raise(documentOpened, new DocumentOpenedEventArgs(doc));
            return doc;
        }

        public Document NewFamilyDocument(string templateFileName)
        {
            if (!File.Exists(templateFileName)) throw new FileNotFoundException("The template does not exist: " + templateFileName);
            var doc = ModelFile.Read(this, templateFileName);
            doc.PathName = "";
            doc.Title = "Family" + (documents.Count + 1);
            Add(doc, false);
            return doc;
        }

        internal void Add(Document doc, bool activate = true)
        {
            documents.Add(doc);
            if (activate && !doc.linked) active = doc;
        }
        internal void Remove(Document doc)
        {
            documents.Remove(doc);
            if (active == doc) active = documents.LastOrDefault(d => !d.linked && !d.IsFamilyDocument);
        }

        // Linked models open read-only, once per path, while a link type uses them.
        internal Document LinkDocument(string path, bool load = true)
        {
            var doc = documents.FirstOrDefault(d => d.linked && d.PathName == path);
            if (doc == null && load)
            {
                doc = ModelFile.Read(this, path);
                doc.linked = true;
                Add(doc, false);
            }
            else if (doc != null && !load) Remove(doc);
            return doc;
        }
    }

    public partial class ControlledApplication
    {
        readonly Application app;
        internal ControlledApplication(Application app) { this.app = app; }
        public string VersionNumber => app.VersionNumber;
        public event EventHandler<DocumentOpeningEventArgs> DocumentOpening { add => app.DocumentOpening += value; remove => app.DocumentOpening -= value; }
        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add => app.DocumentOpened += value; remove => app.DocumentOpened -= value; }
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved { add => app.DocumentSaved += value; remove => app.DocumentSaved -= value; }
        public event EventHandler<DocumentSavingAsEventArgs> DocumentSavingAs { add => app.DocumentSavingAs += value; remove => app.DocumentSavingAs -= value; }
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed { add => app.DocumentClosed += value; remove => app.DocumentClosed -= value; }
        public event EventHandler<FileImportingEventArgs> FileImporting { add => app.FileImporting += value; remove => app.FileImporting -= value; }
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized { add => app.ApplicationInitialized += value; remove => app.ApplicationInitialized -= value; }
    }
}

namespace Autodesk.Revit.DB
{
    public partial class OpenOptions
    {
        public bool Audit { get; set; }
        public bool AllowOpeningLocalByWrongUser { get; set; }
    }
}

namespace Autodesk.Revit.Creation
{
    public partial class Application
    {
        public Autodesk.Revit.DB.Options NewGeometryOptions() => new Autodesk.Revit.DB.Options();
    }
}

namespace Autodesk.Revit.DB.Events
{

    public abstract partial class RevitAPIEventArgs : EventArgs
    {
        bool cancelled;
        public virtual bool Cancellable => false;
        public bool IsCancelled() => cancelled;
        public void Cancel()
        {
            if (!Cancellable) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The event cannot be cancelled.");
            cancelled = true;
        }
    }
    public abstract partial class RevitAPIPreEventArgs : RevitAPIEventArgs { public override bool Cancellable => true; }

    public partial class DocumentOpeningEventArgs : RevitAPIPreEventArgs
    {
        internal DocumentOpeningEventArgs(string path) { PathName = path; }
        public string PathName { get; }
    }
    public partial class DocumentOpenedEventArgs : RevitAPIEventArgs
    {
        internal DocumentOpenedEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }
    public partial class DocumentSavedEventArgs : RevitAPIEventArgs
    {
        internal DocumentSavedEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }
    public partial class DocumentSavingAsEventArgs : RevitAPIPreEventArgs { }
    public partial class DocumentClosedEventArgs : RevitAPIEventArgs { }
    public partial class FileImportingEventArgs : RevitAPIPreEventArgs
    {
        internal FileImportingEventArgs(string path) { Path = path; }
        public string Path { get; }
    }
    public partial class ApplicationInitializedEventArgs : RevitAPIEventArgs { }
}

namespace Autodesk.Revit.Exceptions
{
    // The one exception class of the host that the code names (grading catches it); elsewhere the
    // stand-in throws the plain .NET exceptions.
    public partial class InvalidOperationException : System.InvalidOperationException { public InvalidOperationException(string message) : base(message) { } }
}
