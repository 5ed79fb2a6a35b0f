/*
 * Starts the exam add-in RibbonAddClass the way Revit does and checks how it reacts. Start writes
 * the package path into edu.ini, makes the add-in and calls OnStartup; after that,
 * EduModule.EduApp holds a student application for that package. Raising ApplicationInitialized
 * then opens the topic's run model, and later events on that Application (file import, save-as,
 * document close, shutdown) exercise the add-in's handlers. Each test builds its own package in a
 * fresh temp folder, and Saved reopens a package to read what was written into it.
 */
using System;
using System.IO;
using System.Reflection;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EduAPI;
using EduAPI.Core;
using EduAPI.DB;
using EduAPI.External;
using EduAPI.Net;
using UIClass;
using Xunit;

namespace UIClass.Tests
{
    // The exam add-in made and started on the Revit stand-in as Revit makes and starts it.
    public class RibbonAddClassTests
    {
        /// <summary>
        /// The system folder where the add-in finds edu.ini, WorkPlace.exe and Data\tempRvt.rvt.
        /// </summary>
        static readonly string Sys = EduModule.SystemPath;

        static RibbonAddClassTests()
        {
            // Copies the WorkPlace.exe lying beside the test assembly, overwriting any file
            // already in the system folder.
            File.Copy(Path.Combine(Path.GetDirectoryName(typeof(RibbonAddClassTests).Assembly.Location), "WorkPlace.exe"), Sys + "WorkPlace.exe", true);
        }

        /// <summary>
        /// Each Start replaces the process-wide app, so read this after the Start it should belong
        /// to.
        /// </summary>
        static StuApplication Edu => (StuApplication)EduModule.EduApp;

        // A package of one topic whose run model is an empty stand-in model; a timer makes it time-limited.
        static string Package(string timer = null)
        {
            // The run model holds only an empty root carrying a version.
            string dir = Path.Combine(Path.GetTempPath(), "uiclass-" + Guid.NewGuid().ToString("N"));
            string package = Path.Combine(dir, "exam.zip"), model = Path.Combine(dir, "exam.rvt");
            Directory.CreateDirectory(dir);
            File.WriteAllText(model, "<model version=\"2022\"/>");
            // IsLimitTime is set only for a non-null timer, and Timer is stored as given.
            TeaApplication.NewProject(package, 2022, db => { db.ExamInfo.IsLimitTime = timer != null; db.ExamInfo.Timer = timer; });
            var tea = TeaApplication.CreateForRevit(package);
            // RunRvtPath names the model file that ApplicationInitialized opens.
            tea.AddTopicDb(new DbToptip { TopicName = "Topic", MajorName = "BuildRebar", RunRvtPath = model });
            // Saved and disposed before the add-in opens the package.
            tea.SaveProject();
            tea.Dispose();
            return package;
        }

        // What Revit does: edu.ini written by the launcher, the add-in made, then OnStartup.
        static (RibbonAddClass addIn, UIControlledApplication ui, Application app) Start(string package)
        {
            // Each start has an add-in id of its own, so its link updater registers beside the earlier ones.
            TextLoader.CreateByPath(Sys + @"Project\TempProject\edu.ini").SetParam("ProjectPath", package);
            // A fresh Application per start, so events raised later reach only this add-in.
            var app = new Application();
            var ui = new UIControlledApplication(app, new AddInId(Guid.NewGuid()));
            var addIn = new RibbonAddClass();
            Assert.Equal(Result.Succeeded, addIn.OnStartup(ui));
            return (addIn, ui, app);
        }

        // Started, then Revit is ready: the exam model opens.
        static Document Open(out Application app)
        {
            app = Start(Package()).app;
            app.RaiseApplicationInitialized();
            // Once Revit is initialized, the active document is the exam model.
            return new UIApplication(app).ActiveUIDocument.Document;
        }

        static EduXmlProjectDatabase Saved(string package)
        {
            // Disposing releases the package; its ProjectDb is still read afterwards.
            var stu = StuApplication.CreateForTemp(package);
            stu.Dispose();
            return stu.ProjectDb;
        }

        [Fact]
        public void StartupActivatesTheFirstTopicAndStartsTheClockOnlyForATimeLimitedExam()
        {
            Start(Package());
            // The first topic is active right after startup.
            Assert.Equal("Topic", Edu.ActivityDbToptip.TopicName);
            // Without a timer no clock starts, so StartTimer stays null.
            Assert.Null(Edu.ProjectDb.ExamInfo.StartTimer);
            Start(Package("01:00:00"));
            Assert.NotNull(Edu.ProjectDb.ExamInfo.StartTimer);
        }

        [Fact]
        public void ApplicationInitializedOpensTheExamModelAndStartsItsTopic()
        {
            var (addIn, _, app) = Start(Package());
            app.RaiseApplicationInitialized();
            var doc = new UIApplication(app).ActiveUIDocument.Document;
            Assert.Equal(Edu.ActivityDbToptip.RunRvtPath, doc.PathName);
            // The run model is the only open document.
            Assert.Equal(1, app.Documents.Size);
            // The topic's context, which the clock's end hands to CloseRevit, holds the model.
            var context = (ActivityContext)typeof(RibbonAddClass).GetField("context", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(addIn);
            Assert.Same(doc, context.Document);
        }

        [Fact]
        public void OnlyTheTempModelIsImported()
        {
            var doc = Open(out var app);
            // A dwg import comes back false, an import of Data\tempRvt.rvt true.
            Assert.False(app.RaiseFileImporting(doc, Path.Combine(Path.GetTempPath(), "plan.dwg"), "dwg"));
            Assert.True(app.RaiseFileImporting(doc, Sys + @"Data\tempRvt.rvt", "rvt"));
        }

        [Fact]
        public void SaveAsIsCancelled()
        {
            var doc = Open(out _);
            string other = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".rvt");
            // SaveAs throws OperationCanceledException and leaves no file at the target path.
            Assert.Throws<OperationCanceledException>(() => doc.SaveAs(other));
            Assert.False(File.Exists(other));
        }

        [Fact]
        public void ALinkOfTheTempModelIsKept()
        {
            var doc = Open(out _);
            // Data may not exist yet in the system folder.
            Directory.CreateDirectory(Sys + "Data");
            // A copy of the opened exam model serves as tempRvt.rvt.
            File.Copy(doc.PathName, Sys + @"Data\tempRvt.rvt", true);
            RevitLinkInstance link;
            using (var t = new Transaction(doc, "link"))
            {
                t.Start();
                var type = RevitLinkType.Create(doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(Sys + @"Data\tempRvt.rvt"), new RevitLinkOptions(false));
                link = RevitLinkInstance.Create(doc, type.ElementId);
                t.Commit();
            }
            // After the commit the link instance is still in the document.
            Assert.NotNull(doc.GetElement(link.Id));
        }

        [Fact]
        public void ClosingADocumentSavesThePackage()
        {
            var doc = Open(out _);
            // The change lives only in memory until the package is saved.
            Edu.ProjectDb.ExamInfo.Timer = "00:10:00";
            // Closed without saving the model itself.
            doc.Close(false);
            Edu.Dispose(); // the add-in holds the package open
            // The reopened package shows the change, so closing the document wrote it.
            Assert.Equal("00:10:00", Saved(Edu.SrcPathInfo.FullName).ExamInfo.Timer);
        }

        [Fact]
        public void ShutdownSavesThePackage()
        {
            string package = Package();
            var (addIn, ui, _) = Start(package);
            Edu.ProjectDb.ExamInfo.Timer = "00:05:00";
            Assert.Equal(Result.Succeeded, addIn.OnShutdown(ui));
            // OnShutdown succeeds, and the reopened package holds the new timer.
            Assert.Equal("00:05:00", Saved(package).ExamInfo.Timer);
        }
    }
}
