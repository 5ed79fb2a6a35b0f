/*
 * xUnit tests drive the EduAPI teacher and student applications end to end: a teacher application
 * writes an exam package, and teacher-temp, student and student-temp applications then reopen it
 * while the assertions pin down what each one reads back. Most tests start from NewPackage, which
 * builds a package in a fresh temporary folder, and from Topic, which builds the topic records
 * added to it. The other tests exercise helpers on their own: the zip loader, XML serialization,
 * the timer clock, and the static AppHepler routines for versions, paths, the registry, forms and
 * assembly loading.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using EduAPI;
using EduAPI.Core;
using EduAPI.DB;
using EduAPI.External;
using EduAPI.Library;
using EduAPI.Net;
using Microsoft.Win32;
using Xunit;

// The jobs share process-wide state (EduModule.EduApp, the cached workplace version, the cwd).
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EduApiTests
{
    /// <summary>
    /// A verify rule that always fails. VerifyToptipRefusesAndReturnsTheVerifyResult registers it
    /// under the name "False" so that a topic naming that rule reaches a real verify call.
    /// </summary>
    public class FalseVerify : Verify
    {
        public override bool Excute(ActivityContext context) => false;
    }

    public class EduApiTests
    {
        /// <summary>
        /// All the system-folder paths below are built by plain string concatenation, so they rely
        /// on this path ending in a backslash, which SystemFolderJoinsLandInsideIt asserts.
        /// </summary>
        static readonly string Sys = EduModule.SystemPath;

        static EduApiTests()
        {
            // GetWorkPlaceVersion reads WorkPlace.exe of the system folder: stand a versioned assembly there.
            if (!File.Exists(Sys + "WorkPlace.exe"))
                File.Copy(typeof(Newtonsoft.Json.JsonConvert).Assembly.Location, Sys + "WorkPlace.exe");
            // AddIniPath writes config\Path.ini under the system folder, so the folder must
            // already exist.
            Directory.CreateDirectory(Sys + "config");
        }

        static string Tmp()
        {
            // The "N" format gives 32 hex digits with no hyphens, so each call returns a new,
            // empty folder and no test sees another test's files.
            var dir = Path.Combine(Path.GetTempPath(), "eduapi-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        static string Write(string dir, string name, string text)
        {
            var path = Path.Combine(dir, name);
            File.WriteAllText(path, text);
            return path;
        }

        static MemoryStream Mem(string text) => new MemoryStream(Encoding.UTF8.GetBytes(text));

        static string Read(Stream s)
        {
            s.Position = 0;
            return new StreamReader(s).ReadToEnd();
        }

        static DbToptip Topic(string name, string dir, string verify = "ScoreCalculate", bool question = true)
        {
            // The run model path is placed in the given folder. StudentOpensTheExam expects to
            // read back that same path when the topic was built in the package folder.
            var db = new DbToptip { TopicName = name, MajorName = "BuildRebar", VerifyName = verify, RunRvtPath = Path.Combine(dir, "run.rvt") };
            var group = new TopicGroup { QuestionNumber = 1 };
            // With question false the group keeps no questions, which is how the "no rules" topic
            // is built.
            if (question)
                group.TopicDetails.Add(new TopicQuestion { QuestionNumber = 1, CorrespondingAlgorithm = 5, ScoreValue = 10 });
            db.XmlDb.TopicInfos.TopicDetails.Add(group);
            // The model entry "All" holds the text "model " plus the topic name, so ExportFile can
            // be checked by reading that text back, for example "model T2".
            db.Zip.AddStream("All", Mem("model " + name));
            return db;
        }

        // A package made by the teacher API: topic 1 ("T1") and the extra file extra.txt.
        static string NewPackage(bool onlyOne = false)
        {
            var dir = Tmp();
            var path = Path.Combine(dir, "exam.cxp");
            // The callback edits the new project database before it is written; here it only sets
            // OnlyOneTopic.
            Assert.True(TeaApplication.NewProject(path, 2022, db => db.OnlyOneTopic = onlyOne));
            var tea = TeaApplication.CreateForRevit(path);
            tea.AddTopicDb(Topic("T1", dir));
            Assert.True(tea.AddExtraFile(Write(dir, "extra.txt", "extra")));
            tea.SaveProject();
            // The package is disposed before its path is returned, because every caller opens it
            // again with a new application.
            tea.Dispose();
            return path;
        }

        [Fact]
        public void TeacherBuildsAPackage()
        {
            var path = NewPackage();
            var tea = TeaApplication.CreateForRevit(path);
            Assert.Same(tea, EduModule.EduApp);
            Assert.True(tea.SrcPathInfo.IsTeacher);
            // The setter is checked through reflection, since a test cannot show that a setter is
            // not public by calling it.
            Assert.False(typeof(PathInfo).GetProperty(nameof(PathInfo.IsTeacher)).SetMethod.IsPublic);
            Assert.Equal("exam", tea.ProjectDb.ProjectName);
            Assert.Equal("exam", tea.ProjectDb.ExamInfo.Name);
            Assert.Equal(2022, tea.HeaderInfo.RevitVersion);
            Assert.Equal(AppHepler.GetWorkPlaceVersion(), tea.HeaderInfo.VersionInfo.CreateVersion);
            // T2 is the second topic, so the header lists the ids 1 and 2 once the package is
            // reopened.
            Assert.True(tea.AddTopicDb(Topic("T2", Path.GetDirectoryName(path))));
            tea.SaveProject();
            tea.Dispose();

            var temp = TeaApplication.CreateTemp(path);
            Assert.True(temp.SrcPathInfo.IsTemp);
            Assert.Equal(new[] { 1, 2 }, temp.HeaderInfo.ToptipPropertyGroup.TopicDetails.Select(t => t.Id));
            var t2 = temp.GetDbTopic(2);
            Assert.Equal(2, t2.XmlDb.TopicId);
            Assert.Equal("T2", t2.TopicName);
            var model = Path.Combine(Path.GetDirectoryName(path), "All.rvt");
            Assert.True(t2.ExportFile("All", model));
            Assert.Equal("model T2", File.ReadAllText(model));
            Assert.Equal("extra", Read(temp.GetExtraFile("extra.txt")));
            temp.Dispose();
            // The current directory is moved to an empty folder so that a bare file name is
            // resolved there; NewProject must accept it.
            Environment.CurrentDirectory = Tmp();
            Assert.True(TeaApplication.NewProject("bare.cxp", 2022));
        }

        [Fact]
        public void TeacherRefusesAMissingPackageAndBadExtraFiles()
        {
            var none = Path.Combine(Tmp(), "none.cxp");
            Assert.Throws<CxException>(() => TeaApplication.CreateForRevit(none));
            Assert.Throws<CxException>(() => TeaApplication.CreateTemp(none));
            var tea = TeaApplication.CreateTemp(NewPackage());
            // An empty path and a missing file both give false rather than an exception, and a
            // missing entry gives null.
            Assert.False(tea.AddExtraFile(""));
            Assert.False(tea.AddExtraFile(none));
            Assert.Null(tea.GetExtraFile("none.txt"));
            tea.Dispose();
        }

        [Fact]
        public void OnlyOneTopicReplacesTheSingleTopic()
        {
            var path = NewPackage(onlyOne: true);
            var tea = TeaApplication.CreateTemp(path);
            tea.AddTopicDb(Topic("T2", Tmp()));
            tea.SaveProject();
            tea.Dispose();
            var again = TeaApplication.CreateTemp(path);
            var only = again.HeaderInfo.ToptipPropertyGroup.TopicDetails.Single();
            // With OnlyOneTopic the header keeps its single entry, id 1 named T1, while the topic
            // stored under id 1 is replaced by T2.
            Assert.Equal(1, only.Id);
            Assert.Equal("T1", only.Name);
            Assert.Equal("T2", again.GetDbTopic(1).TopicName);
            again.Dispose();
        }

        [Fact]
        public void StudentOpensTheExam()
        {
            var path = NewPackage();
            var stu = StuApplication.CreateForRevit(path);
            Assert.Same(stu, EduModule.EduApp);
            Assert.False(stu.SrcPathInfo.IsTeacher);
            // A topic must be selected by its header id before its run path can be read or the
            // topic opened.
            stu.SetActivityDbToptip(stu.HeaderInfo.ToptipPropertyGroup.TopicDetails[0].Id);
            Assert.Equal(Path.Combine(Path.GetDirectoryName(path), "run.rvt"), stu.ActivityDbToptip.RunRvtPath);
            var context = new ActivityContext(stu);
            // Startup runs before OpenToptip on the same context, which is the order these calls
            // are made here.
            Assert.True(stu.Startup(context));
            Assert.True(stu.OpenToptip(context));
            Assert.Equal("extra", Read(stu.GetExtraFile("extra.txt")));
            stu.ProjectDb.UserInfo.Name = "Li";
            stu.SaveProject();
            stu.Dispose();

            var temp = StuApplication.CreateForTemp(path);
            // The temp application has no Config, yet it still reads the name saved by the
            // student.
            Assert.Null(temp.Config);
            Assert.Equal("Li", temp.ProjectDb.UserInfo.Name);
            temp.Dispose();
        }

        [Fact]
        public void VerifyToptipRefusesAndReturnsTheVerifyResult()
        {
            var path = NewPackage();
            var tea = TeaApplication.CreateTemp(path);
            tea.AddTopicDb(Topic("no rules", Tmp(), question: false));
            tea.AddTopicDb(Topic("unknown", Tmp(), verify: "Nothing"));
            tea.AddTopicDb(Topic("false", Tmp(), verify: "False"));
            tea.SaveProject();
            tea.Dispose();
            var stu = StuApplication.CreateForRevit(path);
            // The config item maps the rule name "False" to FalseVerify in this test assembly, so
            // topic 4 resolves to it.
            stu.Config.VerifyConfig.Items.Add(new ConfigItem { Name = "False", Type = typeof(FalseVerify).FullName, Assembly = "EduAPI.Tests" });
            var context = new ActivityContext(stu);
            // With no topic selected the call throws. The ids that follow are T1 as 1, then "no
            // rules" as 2, "unknown" as 3 and "false" as 4, in the order they were added.
            Assert.Equal("请添加一个主题.", Assert.Throws<Exception>(() => stu.VerifyToptip(context)).Message);
            stu.SetActivityDbToptip(2);
            Assert.Equal("没法添加评分规则.", Assert.Throws<Exception>(() => stu.VerifyToptip(context)).Message);
            stu.SetActivityDbToptip(3);
            Assert.StartsWith("选择的主题无法创建", Assert.Throws<Exception>(() => stu.VerifyToptip(context)).Message);
            stu.SetActivityDbToptip(4);
            // A rule that resolves but fails gives false instead of an exception.
            Assert.False(stu.VerifyToptip(context));
            stu.Dispose();
        }

        [Fact]
        public void ClockCountsDownToZeroAndEnds()
        {
            var stu = StuApplication.CreateForRevit(NewPackage());
            var clock = stu.TimerClock;
            // Start throws while the exam time is still the template default.
            Assert.Throws<Exception>(() => clock.Start());
            stu.ProjectDb.ExamInfo.Timer = "00:00:01";
            StuApplication ended = null;
            clock.TimerEnd += s => ended = s;
            clock.Start();
            Assert.NotNull(stu.ProjectDb.ExamInfo.StartTimer);
            // The message queue is pumped so that anything the clock delivers through it can run.
            // The loop gives up after 10 seconds so a clock that never ends fails the test instead
            // of hanging.
            for (var sw = Stopwatch.StartNew(); ended == null && sw.Elapsed.TotalSeconds < 10;)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.Same(stu, ended);
            Assert.Equal("00:00:00", stu.ProjectDb.ExamInfo.Timer);
            Assert.Equal("00:00:00", clock.GetString());
            // CommitTest is what marks the exam as over.
            clock.CommitTest();
            Assert.True(stu.ProjectDb.ExamInfo.IsOver);
            stu.Dispose();
        }

        [Fact]
        public void ClockWithNoTimeLeftEndsAtOnce()
        {
            var stu = StuApplication.CreateForRevit(NewPackage());
            stu.ProjectDb.ExamInfo.Timer = "00:00:00";
            StuApplication ended = null;
            stu.TimerClock.TimerEnd += s => ended = s;
            stu.TimerClock.Start();
            // No messages are pumped before this assertion, so with zero time left TimerEnd must
            // fire during Start itself.
            Assert.Same(stu, ended);
            stu.Dispose();
            var date = new DateTime(2024, 3, 5, 7, 8, 9);
            // The expected strings show that month and day are not padded while hours, minutes and
            // seconds are padded to two digits, so 7 becomes "07".
            Assert.Equal("2024/3/5", TimerClock.ToDateString(date));
            Assert.Equal("07:08:09", TimerClock.ToTimeString(date));
        }

        [Fact]
        public void ZipLoaderAddsGetsRemovesAndSaves()
        {
            var dir = Tmp();
            var zip = ZipLoader.CreateNew();
            zip.AddStream("a.txt", Mem("a"));
            // Entry names use backslashes, and the AddFold and AddSteams entries below share the
            // prefix "Fold".
            zip.AddFile(@"Infos\Extra\f.txt", Write(dir, "f.txt", "f"));
            Directory.CreateDirectory(Path.Combine(dir, "fold"));
            Write(dir, "fold/g.txt", "g");
            zip.AddFold(Path.Combine(dir, "fold"), "Fold");
            zip.AddSteams(new Dictionary<string, Stream> { [@"Fold\h.txt"] = Mem("h") });

            var open = ZipLoader.CreateOpen(zip.GetZipSteam());
            Assert.Equal("a", Read(open.GetSteam("a.txt")));
            // GetSteams returns every entry under the prefix, whether it came from AddFold (g) or
            // from AddSteams (h).
            Assert.Equal(new[] { @"Fold\g.txt", @"Fold\h.txt" }, open.GetSteams("Fold").Keys.OrderBy(k => k));
            // A lookup by "Extra" finds only the entry stored under Infos\Extra.
            Assert.Equal(@"Infos\Extra\f.txt", open.GetSteamsByExtension("Extra").Keys.Single());
            Assert.True(open.Remove("a.txt"));
            Assert.Null(open.GetSteam("a.txt"));
            var file = Path.Combine(dir, "out", "p.zip");
            // The "out" folder does not exist yet, so SaveAs must create it.
            Assert.True(open.SaveAs(file));
            Environment.CurrentDirectory = dir;
            // A bare name is saved relative to the current directory, as the next assertion
            // checks.
            Assert.True(open.SaveAs("bare.zip"));
            Assert.True(File.Exists(Path.Combine(dir, "bare.zip")));

            var saved = ZipLoader.CreateOpen(file);
            Assert.True(saved.ExportFile(@"Fold\g.txt", Path.Combine(dir, "g2.txt")));
            Assert.Equal("g", File.ReadAllText(Path.Combine(dir, "g2.txt")));
            Assert.Equal(2, saved.GetSteams("Fold").Count);
            Assert.True(saved.Remove(@"Fold\h.txt"));
            saved.AddStream("n.txt", Mem("n"));
            // Save writes the removal and the addition back to the file the loader was opened
            // from, which the fresh loader below confirms.
            saved.Save();
            saved.Dispose();
            var again = ZipLoader.CreateOpen(file);
            Assert.Equal("n", Read(again.GetSteam("n.txt")));
            Assert.Null(again.GetSteam("a.txt"));
            Assert.Null(again.GetSteam(@"Fold\h.txt"));
            again.Dispose();
        }

        [Fact]
        public void XmlSerializeReadsWritesAndCopies()
        {
            var dir = Tmp();
            // A missing file gives null rather than an exception.
            Assert.Null(XmlSerialize.DeSerialize<EduXmlProjectDatabase>(Path.Combine(dir, "none.etmf")));
            var db = XmlSerialize.DeSerialize<EduXmlProjectDatabase>(Sys + @"@Header\ProjectDbDefualt.etmf");
            db.ProjectName = "P";
            var file = Path.Combine(dir, "as.etmf");
            // After SaveAs, Save on the reloaded object writes back to the file it came from.
            db.SaveAs(file);
            var saved = XmlSerialize.DeSerialize<EduXmlProjectDatabase>(file);
            Assert.Equal("P", saved.ProjectName);
            saved.UserInfo.Name = "Li";
            saved.Save();
            using (var stream = File.OpenRead(file))
                Assert.Equal("Li", XmlSerialize.DeSerialize<EduXmlProjectDatabase>(stream).UserInfo.Name);
            // Copy returns a separate object with equal data, and GetStream serializes it again.
            var copy = (EduXmlProjectDatabase)saved.Copy(typeof(EduXmlProjectDatabase));
            Assert.NotSame(saved, copy);
            Assert.Equal("Li", copy.UserInfo.Name);
            Assert.Equal("P", XmlSerialize.DeSerialize<EduXmlProjectDatabase>(copy.GetStream()).ProjectName);
        }

        [Fact]
        public void AppHeplerReadsVersionsAndKeepsThePathHistory()
        {
            Assert.Equal(FileVersionInfo.GetVersionInfo(Sys + "WorkPlace.exe").FileVersion, AppHepler.GetWorkPlaceVersion());
            if (File.Exists(Sys + @"config\Path.ini"))
                File.Delete(Sys + @"config\Path.ini");
            // The test expects saveDir to hold the last path, and addPath to list b.rfa and a.rfa
            // once each in first-seen order, without c.rvt.
            foreach (var p in new[] { "/m/b.rfa", "/m/a.rfa", "/m/b.rfa", "/m/c.rvt" })
                AppHepler.AddIniPath(p);
            var ini = TextLoader.CreateByPath(Sys + @"config\Path.ini");
            Assert.Equal("/m/c.rvt", ini.GetParam("saveDir"));
            Assert.Equal(new[] { "/m/b.rfa", "/m/a.rfa" }, ini.GetParams("addPath"));

            // A CxTools\RevitNNNN folder is enough for version NNNN to count as supported.
            Directory.CreateDirectory(Sys + @"CxTools\Revit2099");
            Assert.Contains(2099, AppHepler.GetSoftwareSupportRevitVersions());
            Assert.False(AppHepler.VerifyRevitVersion(1999, out var error));
            Assert.Contains("1999", error);
            Assert.False(AppHepler.IsValidPath("rel/x.rvt", out error));
            var dir = Tmp();
            Write(dir, "a3.txt", "");
            Write(dir, "b7.txt", "");
            Write(dir, "c20240305123456.txt", "");
            // The expected a8 is one past 7, the largest suffix among a3 and b7. The long digit
            // run of the c file does not win, and a.txt itself must exist for this call.
            Assert.Equal(Path.Combine(dir, "a8.txt"), AppHepler.GetDefaultPath(Write(dir, "a.txt", "")));
            Environment.CurrentDirectory = dir;
            Assert.Equal(Path.Combine(dir, "a8.txt"), AppHepler.GetDefaultPath("a.txt"));
            using (var form = new Form { Name = "probe", ShowInTaskbar = false })
            {
                AppHepler.SettingForm(form);
                Assert.False(AppHepler.IsFormOpen(form));
                form.Show();
                // A different form with the same Name counts as open, so the check goes by name
                // and only after Show.
                Assert.True(AppHepler.IsFormOpen(new Form { Name = "probe" }));
            }
        }

        [Fact]
        public void RegistryStartupFileRegistersTheExtensionAndNotifiesTheShell()
        {
            try
            {
                // The icon path is stored as given, and the test expects the command to be the
                // given text with 167 appended after its trailing space.
                AppHepler.RegistryStartupFile(".cxtest", "/i.ico", "/w.exe ");
                Assert.Equal(".cxtestfile", Registry.ClassesRoot.OpenSubKey(".cxtest").GetValue(""));
                Assert.Equal("/i.ico", Registry.ClassesRoot.OpenSubKey(@".cxtestfile\DefaultIcon").GetValue(""));
                Assert.Equal("/w.exe 167", Registry.ClassesRoot.OpenSubKey(@".cxtestfile\shell\open\command").GetValue(""));
            }
            finally
            {
                // The finally block removes both keys even if an assertion failed, and passing
                // false means a missing key is not an error.
                Registry.ClassesRoot.DeleteSubKeyTree(".cxtest", false);
                Registry.ClassesRoot.DeleteSubKeyTree(".cxtestfile", false);
            }
        }

        [Fact]
        public void SystemFolderJoinsLandInsideIt()
        {
            Assert.EndsWith(@"EduAPI\", Sys);
            Directory.CreateDirectory(Sys + @"CxTools_9999\CxTools");
            File.WriteAllText(Sys + @"CxTools_9999\CxTools\sub.txt", "s");
            File.WriteAllText(Sys + @"CxTools_9999\main.txt", "m");
            // The files of CxTools_9999 and of its CxTools subfolder both end up directly in the
            // system folder.
            AppHepler.Copydll("9999");
            Assert.Equal("s", File.ReadAllText(Sys + "sub.txt"));
            Assert.Equal("m", File.ReadAllText(Sys + "main.txt"));
        }

        [Fact]
        public void RevitVersionIsReadFromThePackageHeader()
        {
            var path = NewPackage();
            // A package held open by a reader is still read.
            using (File.OpenRead(path))
                Assert.Equal(2022, AppHepler.GetRevitVersionByZip(path));
            // A missing package gives version 0.
            Assert.Equal(0, AppHepler.GetRevitVersionByZip(Path.Combine(Tmp(), "none.cxp")));
        }

        [Fact]
        public void IsOpenSoftSeesTheWorkplaceOpen()
        {
            // This expects the workplace not to be running before OpenSoft is called.
            Assert.False(AppHepler.IsOpenSoft());
            AppHepler.OpenSoft();
            Assert.True(AppHepler.IsOpenSoft());
        }

        [Fact]
        public void DllInitLoadsAssembliesFromItsFolder()
        {
            var dir = Tmp();
            // A saved dynamic assembly with a single empty public type puts a real DLL into a
            // fresh folder.
            var builder = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("DllInitProbe"), AssemblyBuilderAccess.Save, dir);
            builder.DefineDynamicModule("DllInitProbe", "DllInitProbe.dll").DefineType("Probe", TypeAttributes.Public).CreateType();
            builder.Save("DllInitProbe.dll");
            new DllInit(dir);
            // After DllInit, loading by simple name must resolve to the DLL in that folder.
            Assert.Equal(Path.Combine(dir, "DllInitProbe.dll"), Assembly.Load("DllInitProbe").Location);
        }
    }
}
