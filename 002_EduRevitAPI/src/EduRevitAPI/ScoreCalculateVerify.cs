using System.Linq;
using Autodesk.Revit.DB;
using EduAPI.External;

namespace EduRevitAPI
{
    /// <summary>
    /// The Verify the configuration names for the topics: grades the context's document with
    /// ScoreCalculate and passes when every question of the active topic got its full score.
    /// </summary>
    public class ScoreCalculateVerify : Verify
    {
        public override bool Excute(ActivityContext context)
        {
            var doc = (Document)context.Document;
            var items = new ScoreCalculate(doc, doc.Application).ScoreCalculateFunc();
            var topicId = context.eduApp.ActivityDbToptip.XmlDb.TopicId;
            return items.Where(x => x.TopicId == topicId).All(x => x.Score >= x.FullScore);
        }
    }
}
