using System.Collections.Generic;
using System.Linq;

namespace EduAPI.Core
{
    /// <summary>
    /// The package header (entry Header.emthd): Revit version, versions and the topic list.
    /// </summary>
    public class EduXmlHeaderInfo : XmlSerialize
    {
        public int RevitVersion { get; set; }
        public VersionInfo VersionInfo { get; set; } = new VersionInfo();
        public ToptipPropertyGroup ToptipPropertyGroup { get; set; } = new ToptipPropertyGroup();
    }

    public class VersionInfo
    {
        public string CreateVersion { get; set; }
        public string ProjectVersion { get; set; }
        public string CreateTime { get; set; }
    }

    /// <summary>
    /// The topics of a package; topic <c>Id</c> is stored as the entry <c>Id.toptip</c>.
    /// </summary>
    public class ToptipPropertyGroup
    {
        public List<ToptipProperty> TopicDetails { get; set; } = new List<ToptipProperty>();

        public int Count() => TopicDetails.Count;

        public ToptipProperty Item(int i) => TopicDetails[i];

        public int GetNextId() => TopicDetails.Count == 0 ? 1 : TopicDetails.Max(t => t.Id) + 1;

        public void Add(int id, string name) => TopicDetails.Add(new ToptipProperty { Id = id, Name = name });
    }

    public class ToptipProperty
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// The project database (entry ProjectDB.etmf): names, exam state and the student.
    /// </summary>
    public class EduXmlProjectDatabase : XmlSerialize
    {
        public string ProjectName { get; set; }
        public bool OnlyOneTopic { get; set; }
        public ExamInfo ExamInfo { get; set; } = new ExamInfo();
        public UserInfo UserInfo { get; set; } = new UserInfo();
    }

    public class ExamInfo
    {
        public string Name { get; set; }
        /// <summary>Time left, "HH:mm:ss".</summary>
        public string Timer { get; set; }
        public string StartTimer { get; set; }
        public bool IsOver { get; set; }
        public bool IsLimitTime { get; set; }
    }

    public class UserInfo
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string IDNumber { get; set; }
        public string Grade { get; set; }
    }

    /// <summary>
    /// The database of one topic: its names, the model the student works in and its questions.
    /// </summary>
    public class ToptipXmlDb : XmlSerialize
    {
        public int TopicId { get; set; }
        public string TopicName { get; set; }
        public string MajorName { get; set; }
        public string VerifyName { get; set; }
        public string RunRvtPath { get; set; }
        public TopicInfos TopicInfos { get; set; } = new TopicInfos();
    }

    public class TopicInfos
    {
        public List<TopicGroup> TopicDetails { get; set; } = new List<TopicGroup>();
    }

    /// <summary>
    /// A numbered group of questions.
    /// </summary>
    public class TopicGroup
    {
        public int QuestionNumber { get; set; }
        public List<TopicQuestion> TopicDetails { get; set; } = new List<TopicQuestion>();
    }

    /// <summary>
    /// A question, graded by the algorithm numbered <c>CorrespondingAlgorithm</c>.
    /// </summary>
    public class TopicQuestion
    {
        public int QuestionNumber { get; set; }
        public int CorrespondingAlgorithm { get; set; }
        public List<string> InstanceTypeStr { get; set; } = new List<string>();
        public List<int> ElementId { get; set; } = new List<int>();
        public string AnswerKeywords { get; set; } = "";
        public double ScoreValue { get; set; }
        public string ElementName { get; set; }
    }
}
