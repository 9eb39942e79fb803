using System;
using System.Collections.Generic;

namespace ElbeVex.Core
{
    public class BackupSchedule
    {
        /// <summary>"Daily" or "Weekly".</summary>
        public string? Frequency { get; set; }

        public string? ScheduleType { get; set; }

        /// <summary>Only the time of day is used.</summary>
        public DateTime RunTime { get; set; }

        public DayOfWeek DayOfWeek { get; set; }

        public List<DayOfWeek> DaysOfWeekList { get; set; } = new();
    }
}
