/*
 * Sets up one exam activity when Revit starts and keeps the session confined to it. The
 * constructor reads a project path from an ini file under the system path, builds the student
 * application and makes the first topic the active one. OnStartup wires the document events,
 * registers the link updater, loads the ribbon, starts the activity and, for a timed exam, starts
 * the clock. ApplicationInitialized opens the topic's run path, MdbOpened hands that document to
 * the activity, and the other handlers cancel save-as, opening any other model and importing
 * anything but the temp file.
 */
using System;
using System.IO;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using EduAPI;
using EduAPI.External;
using EduRevitAPI;

namespace UIClass
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class RibbonAddClass : IExternalApplication
    {

        private UIControlledApplication mApp = null;
        private StuApplication EduApp;
        public RibbonAddClass()
        {
            new EduAPI.Net.DllInit(EduModule.SystemPath + "Dev\\");
            string path = EduModule.SystemPath + @"Project\TempProject\edu.ini";
            var loader = EduAPI.Net.TextLoader.CreateByPath(path);
            string ProjectPath = loader.GetParam("ProjectPath");
            EduApp = StuApplication.CreateForRevit(ProjectPath);
            // Only the first topic is ever made active; an empty topic list makes this index fail,
            // and with it the whole add-in construction.
            var topic = EduApp.HeaderInfo.ToptipPropertyGroup.TopicDetails[0];
            EduApp.SetActivityDbToptip(topic.Id);
        }

        public Result OnStartup(UIControlledApplication application)
        {
            mApp = application;
            application.ControlledApplication.DocumentSaved += MdbSaved;
            application.ControlledApplication.DocumentSavingAs += ControlledApplication_DocumentSavingAs;
            application.ControlledApplication.DocumentOpened += MdbOpened;
            application.ControlledApplication.DocumentOpening += MdbOpening;
            application.ControlledApplication.DocumentClosed += DocumentClosed;
            application.ControlledApplication.FileImporting += FileImporting;
            application.ControlledApplication.ApplicationInitialized += ApplicationInitialized;

            // Registers the updater that deletes each newly added Revit link whose model is not
            // the temp file in the Data folder.
            RevitLinkInstanceUpdate.RegisterUpdater(application.ActiveAddInId);
            EduAPI.Net.AppHepler.Copydll(application.ControlledApplication.VersionNumber);
            EduAPI.Net.AppHepler.DeleteAddin();
            EduAPI.Net.AppHepler.OpenSoft();
            EduRevitAPI.RevitHelper.LoadRibbonTab(application);
            // This startup context is later replaced by the one MdbOpened builds for the run-path
            // document; ExaminationEndTime closes Revit through whichever context is current.
            context = new EduAPI.External.ActivityContext(EduApp);
            context.uiapp = application;
            EduApp.Startup(context);
            // The end handler is attached before Start, so the clock can't reach its end without
            // ExaminationEndTime being called.
            if (EduApp.ProjectDb.ExamInfo.IsLimitTime)
            {
                EduApp.TimerClock.TimerEnd += ExaminationEndTime;
                EduApp.TimerClock.Start();
            }
            
            return Result.Succeeded;
        }

        private void ControlledApplication_DocumentSavingAs(object sender, DocumentSavingAsEventArgs e)
        {
            // Every save-as is cancelled, so the model keeps the run path that MdbOpening,
            // MdbOpened and MdbSaved compare against.
            e.Cancel();
        }
        private ActivityContext context;
        private void ExaminationEndTime(StuApplication db)
        {
            EduAPI.Net.MessageBoxEx.Show("考试时间到了,将自动结束考试!");
            // The test is committed before Revit is closed.
            db.TimerClock.CommitTest();
            RevitHelper.CloseRevit(context);
        }

        private void ApplicationInitialized(object sender, ApplicationInitializedEventArgs e)
        {
            Autodesk.Revit.ApplicationServices.Application app = sender as Autodesk.Revit.ApplicationServices.Application;
            string Path = EduApp.ActivityDbToptip.RunRvtPath;
            app.OpenDocumentFile(Path);
            UIApplication uiApp = new UIApplication(app);
            OpenOptions options = new OpenOptions();
            options.Audit = true;
            options.AllowOpeningLocalByWrongUser = false;
            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(Path);
            // Opens the same path again through the UI application so it becomes the active
            // document, auditing it and refusing a local file that belongs to another user.
            uiApp.OpenAndActivateDocument(modelPath, options, false);
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            EduApp.SaveProject();
            EduApp.Dispose();
            return Result.Succeeded;
        }
        public void MdbOpened(object sender, DocumentOpenedEventArgs e)
        {
            var doc = e.Document;
            // Family documents, documents without an active project location, unsaved documents
            // and any path other than the run path are ignored, as is every document while
            // RevitClass.IsOpenDoc is set.
            if (doc.IsFamilyDocument || doc.ActiveProjectLocation == null) return;
            if (RevitLib.RevitClass.IsOpenDoc) return;
            string path = doc.PathName;
            if (string.IsNullOrEmpty(path)) return;
            if (EduApp.ActivityDbToptip.RunRvtPath != path) return;
            context = new ActivityContext(EduApp);
            context.Document = doc;
            context.uiapp = sender;
            EduApp.OpenToptip(context);

        }
        public void MdbOpening(object sender, DocumentOpeningEventArgs e)
        {
            string newPath = e.PathName;
            // The comparison is an exact, case-sensitive string match: the run path written with
            // different letter case still counts as another model and is cancelled.
            if (newPath != EduApp.ActivityDbToptip.RunRvtPath)
            {
                System.Windows.Forms.MessageBox.Show("正在使用考试系统，无法打开其他Revit模型！", "提示");
                e.Cancel();
            }
        }
        public void FileImporting(object sender, FileImportingEventArgs e)
        {
            string newPath = e.Path;
            // Any import whose path is not exactly the Data folder's temp file is cancelled.
            if (newPath != EduModule.SystemPath + "Data\\tempRvt.rvt")
            {
                e.Cancel();
            }
        }
        public void MdbSaved(object sender, DocumentSavedEventArgs e)
        {
            // An exception thrown by these checks is shown in a message box instead of propagating
            // out of the event.
            try
            {
                if (e.Document.IsFamilyDocument) return;
                if (e.Document.Application.Documents.Size == 0) return;
                if (e.Document.PathName.Length == 0) return;
                if (EduApp.ActivityDbToptip == null) return;
                if (EduApp.ActivityDbToptip.RunRvtPath != e.Document.PathName) return;
            }
            catch (Exception ex)
            {
                EduAPI.Net.MessageBoxEx.Show(ex.ToString());
            }
        }

        public void RegisterDockableWindow(UIControlledApplication application)
        {
            try
            {
            }
            catch
            {
                EduAPI.Net.MessageBoxEx.Show("注册可停靠窗口失败");
            }
        }

        private void DocumentClosed(object sender, DocumentClosedEventArgs e)
        {
            // The project is saved whenever any document closes, and once more in OnShutdown.
            EduApp.SaveProject();
        }

        private void HideDockablePane()
        {
        }
        /// <summary>
        /// 隐藏指定的可停靠窗口
        /// </summary>
        /// <param name="dockablePaneId">可停靠窗口的GUID</param>
        private void HideDockablePaneByGuid(DockablePaneId dockablePaneId)
        {
            try
            {
                // Any exception from looking up or hiding the pane is swallowed by the empty catch
                // below.
                DockablePane dockabaleWnd = mApp.GetDockablePane(dockablePaneId);
                if (null == dockabaleWnd) return;
                if (dockabaleWnd.IsShown()) dockabaleWnd.Hide();//隐藏可停靠窗口
            }
            catch
            {
            }
        }
        void Copydll(UIControlledApplication application, string destpath)
        {
            string realPath = @"RevitVersion\Revit" + application.ControlledApplication.VersionNumber;

            // destpath must end with a separator: with "C:\Edu\" and version "2020" this reads
            // "C:\Edu\RevitVersion\Revit2020" and copies "...\Revit2020\a.dll" to "C:\Edu\a.dll",
            // overwriting any existing file. Directory.GetFiles throws when that folder does not
            // exist.
            string MaprootPath = destpath + realPath;
            string[] filelist = Directory.GetFiles(MaprootPath);
            if (filelist != null)
            {
                for (int i = 0; i < filelist.Length; i++)
                {
                    if (File.Exists(filelist[i]))
                    {
                        string FileName = filelist[i].Substring(filelist[i].LastIndexOf("\\") + 1);
                        File.Copy(filelist[i], destpath + FileName, true);
                    }

                }
            }
        }
    }
}
