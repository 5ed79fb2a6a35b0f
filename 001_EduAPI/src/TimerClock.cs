/*
 * Counts down the exam time held in the student project's exam info once per second on a Windows
 * Forms timer. After each step it writes the remaining time back as hh:mm:ss, and it raises
 * TimerEnd when the time reaches zero. Start must run before any ticks arrive. StopTest and
 * CommitTest halt the countdown, and CommitTest also marks the exam over. Static helpers format
 * dates and times as strings.
 */
using EduAPI.DB;
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;

namespace EduAPI
{
    using Timer = System.Windows.Forms.Timer;
    /// <summary>
    /// 时钟
    /// </summary>
    public class TimerClock
    {
        /// <summary>
        /// Only the time of day is used, holding the remaining hours, minutes and seconds.
        /// </summary>
        private DateTime mDate;
        private Timer timer;
        private StuApplication stuApp;
        /// <summary>
        /// 结束
        /// </summary>
        public event System.Action<StuApplication> TimerEnd;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public TimerClock(StuApplication app)
        {
            timer = new Timer();
            stuApp = app;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        private DateTime CreateDate(string timeText)
        {
            // Expects three colon-separated integers: "01:30:00" gives 1 h 30 min on day 2 of year
            // 1. Fewer parts or non-numbers throw, and DateTime rejects hours above 23. Starting
            // on day 2 keeps one-second steps back from midnight above DateTime.MinValue.
            string[] date = timeText.Split(':');
            int hour = int.Parse(date[0]);
            int minute = int.Parse(date[1]);
            int second = int.Parse(date[2]);
            return new DateTime(1, 1, 2, hour, minute, second);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Start()
        {
            if (string.IsNullOrWhiteSpace(this.stuApp.ProjectDb.ExamInfo.Timer))
                throw new Exception("没有发现设定时间.");
            mDate = CreateDate(this.stuApp.ProjectDb.ExamInfo.Timer);
            // The first start time is kept across later starts.
            if (string.IsNullOrEmpty(stuApp.ProjectDb.ExamInfo.StartTimer))
                this.stuApp.ProjectDb.ExamInfo.StartTimer = DateTime.Now.ToString();
            // A stored time of 00:00:00 ends at once without starting the timer.
            if (!IsZero())
            {
                this.timer.Start();
                this.timer.Interval = 1000;
                this.timer.Tick += Tick;
            }
            else
            {
                this.TimerEnd?.Invoke(this.stuApp);
            }

        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void StopTest()
        {
            this.timer.Stop();
            this.timer.Tick -= Tick;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CommitTest()
        {
            StopTest();
            this.stuApp.ProjectDb.ExamInfo.IsOver = true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void Tick(object sender, EventArgs e)
        {
            // From 00:00:03 the ticks step to 2, 1 and 0, and the next tick raises TimerEnd. The
            // timer keeps running but no longer calls this handler.
            if (IsZero())
            {
                this.timer.Tick -= Tick;
                this.TimerEnd?.Invoke(this.stuApp);
            }
            else
            {
                AddSeconds(-1);
            }
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool IsZero()
        {
            return mDate.Hour == 0 && mDate.Minute == 0 && mDate.Second == 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetString()
        {
            return $"{mDate.Hour:D2}:{mDate.Minute:D2}:{mDate.Second:D2}";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddSeconds(int seconds)
        {
            this.mDate = this.mDate.AddSeconds(seconds);
            // Saving after every step lets a later Start on the same exam info resume from the
            // remaining time instead of the full duration.
            this.stuApp.ProjectDb.ExamInfo.Timer = GetString();
        }

        private static char Separator = '/';
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ToDateString(DateTime date)
        {
            // Month and day are not zero-padded, unlike the two-digit fields of ToTimeString.
            return $"{date.Year}{Separator}{date.Month}{Separator}{date.Day}";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ToTimeString(DateTime date)
        {
            return $"{date.Hour:D2}:{date.Minute:D2}:{date.Second:D2}";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ToDateTimeString(DateTime date)
        {
            // Uses DateTime's default formatting, which follows the current culture.
            return date.ToString();
        }
    }
}
