namespace EduAPI.Core
{
    /// <summary>
    /// 作业模式
    /// </summary>
    public enum ETopicMode
    {
        /// <summary>
        /// Zero is the default for an unset field; later members count up, so Exam is 1.
        /// </summary>
        None = 0,
        /// <summary>
        /// 考试
        /// </summary>
        Exam,
        /// <summary>
        /// 练习
        /// </summary>
        Exercise,
        /// <summary>
        /// 课后练习
        /// </summary>
        AfterClassExercises,
    }
}
