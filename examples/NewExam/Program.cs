// Teacher example: an exam package with one topic of one question, whose teacher model and run
// model are a small model file of the Revit stand-in (stubs/RevitAPI), and one extra file.
// Usage: NewExam <package path> [time limit HH:mm:ss]
using System;
using System.IO;
using EduAPI;
using EduAPI.Core;
using EduAPI.DB;

namespace NewExam
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: NewExam <package path> [time limit HH:mm:ss]");
                return 1;
            }
            string package = Path.GetFullPath(args[0]);
            string limit = args.Length > 1 ? args[1] : null;
            string folder = Path.GetDirectoryName(package);
            Directory.CreateDirectory(folder);
            // The model, in the Revit stand-in's file format (stubs/RevitAPI/ModelFile.cs): one level.
            string model = Path.Combine(folder, Path.GetFileNameWithoutExtension(package) + ".rvt");
            File.WriteAllText(model, "<model version=\"2022\"><element id=\"1\" class=\"Level\" name=\"Level 1\" category=\"OST_Levels\" elevation=\"0\"/></model>");
            string extra = Path.Combine(folder, "readme.txt");
            File.WriteAllText(extra, "Model the project in the exam model and save it.");

            TeaApplication.NewProject(package, 2022, db =>
            {
                db.ExamInfo.IsLimitTime = limit != null;
                db.ExamInfo.Timer = limit;
            });
            var tea = TeaApplication.CreateForRevit(package);
            var topic = new DbToptip { TopicName = "Topic 1", MajorName = "BuildRebar", VerifyName = "ScoreCalculate", RunRvtPath = model };
            topic.Zip.AddFile("All", model);
            // The question: how many levels (algorithm 5, element count; type code 25 is levels,
            // element 1 the teacher's level).
            var question = new TopicQuestion { QuestionNumber = 1, CorrespondingAlgorithm = 5, ElementName = "Levels", ScoreValue = 10 };
            question.InstanceTypeStr.Add("25");
            question.ElementId.Add(1);
            var group = new TopicGroup { QuestionNumber = 1 };
            group.TopicDetails.Add(question);
            topic.XmlDb.TopicInfos.TopicDetails.Add(group);
            tea.AddTopicDb(topic);
            tea.AddExtraFile(extra);
            tea.SaveProject();
            tea.Dispose();
            Console.WriteLine(package);
            return 0;
        }
    }
}
