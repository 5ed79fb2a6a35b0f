/*
 * Holds the grade of one question and gathers error element ids: AddErrorDic merges a map of error
 * text to ids into ErrorDic, creating a key's list the first time it appears, so ids from several
 * calls collect under that one key.
 */
using System.Collections.Generic;

namespace EduAPI.DB
{
    /// <summary>
    /// The grade of one question: full score, score got, error text and the teacher element ids
    /// behind each error.
    /// </summary>
    public class AnswerItem
    {
        public AnswerItem(int topicId, string topicItemId, string topicItemName, double fullScore, double score,
            string error)
        {
            TopicId = topicId;
            TopicItemId = topicItemId;
            TopicItemName = topicItemName;
            FullScore = fullScore;
            Score = score;
            Error = error;
        }

        public int TopicId { get; set; }
        public string TopicItemId { get; set; }
        public string TopicItemName { get; set; }
        public double FullScore { get; }
        public double Score { get; }
        public string Error { get; }
        public Dictionary<string, List<int>> ErrorDic { get; } = new Dictionary<string, List<int>>();

        /// <summary>
        /// Duplicates are kept: merging {"A": [1]} twice leaves {"A": [1, 1]}, and the caller's
        /// dictionary is not stored.
        /// </summary>
        public void AddErrorDic(Dictionary<string, List<int>> errorDic)
        {
            foreach (var pair in errorDic)
            {
                if (!ErrorDic.ContainsKey(pair.Key))
                    ErrorDic.Add(pair.Key, new List<int>());
                ErrorDic[pair.Key].AddRange(pair.Value);
            }
        }
    }
}
