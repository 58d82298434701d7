/*
 * Holds one project's schedule, read once from the project file at construction, and answers
 * whether a given moment is due: isRunDay checks the calendar rule in Frequency, and isRunTime
 * checks the clock. Each minute the service calls both and starts the project only when both are
 * true. A changed schedule in the project file is therefore not seen until a new timer is built.
 */
using System;

using SimpleSend.BLL;

namespace SimpleSendService
{
    public class CProjectTimer
    {
        private string m_sFileName;
        private DateTime m_startTime;

        private long m_lInterval;
        private string m_sHoursMins;
        private string m_sFrequency;
        private bool m_bMulti;

        /// <summary>
        /// The fields get defaults and are then overwritten from the opened project. FileName keeps
        /// the path for matching against running projects.
        /// </summary>
        public CProjectTimer(string projFileName)
        {
            m_sFileName = string.Empty;
            m_startTime = DateTime.Now;

            m_lInterval = 0;
            m_sHoursMins = string.Empty;
            m_sFrequency = string.Empty;

            bool encrypt = false;
            CProject project = CProject.Open(projFileName, ref encrypt);
            FileName = projFileName;

            StartTime = project.StartTime;
            Interval = project.Interval;
            HoursMins = project.HoursMins;
            Frequency = project.Frequency;
            MoreThanDaily = project.MoreThanDaily;
        }

        public string FileName
        {
            get
            {
                return m_sFileName;
            }
            set
            {
                m_sFileName = value;
            }
        }

        public DateTime StartTime
        {
            get
            {
                return m_startTime;
            }
            set
            {
                m_startTime = value;
            }
        }

        public long Interval
        {
            get
            {
                return m_lInterval;
            }
            set
            {
                m_lInterval = value;
            }
        }

        public string HoursMins
        {
            get
            {
                return m_sHoursMins;
            }
            set
            {
                m_sHoursMins = value;
            }
        }

        public string Frequency
        {
            get
            {
                return m_sFrequency;
            }
            set
            {
                m_sFrequency = value;
            }
        }

        public bool MoreThanDaily
        {
            get
            {
                return m_bMulti;
            }
            set
            {
                m_bMulti = value;
            }
        }

        
        /// <summary>
        /// Only "Daily", "Mon-Fri", "Weekly" and "Monthly" can return true, and the comparison is
        /// exact, so any other text means the project never runs. Weekly matches StartTime's
        /// weekday and Monthly its day of month; for example, a start on the 15th runs on every
        /// 15th.
        /// </summary>
        public bool isRunDay(DateTime testTime)
        {
            if (m_sFrequency == "Daily")
            {
                return true;
            }

            if (m_sFrequency == "Mon-Fri")
            {
                if (testTime.DayOfWeek != DayOfWeek.Saturday && testTime.DayOfWeek != DayOfWeek.Sunday)
                {
                    return true;
                }
            }

            if (m_sFrequency == "Weekly")
            {
                if (testTime.DayOfWeek == m_startTime.DayOfWeek)
                {
                    return true;
                }
            }

            if (m_sFrequency == "Monthly")
            {
                if (testTime.Day == m_startTime.Day)
                {
                    return true;
                }
            }
           
            return false;
        }

        /// <summary>
        /// Returns true at the minute matching StartTime's hour and minute, whatever the other
        /// settings. With MoreThanDaily it also accepts any minute whose whole minutes since
        /// StartTime divide evenly by the step, which is Interval minutes for "Mins" and Interval
        /// hours otherwise. For example, with a start of 08:00, "Mins" and an Interval of 15, 09:30
        /// is 90 minutes on, 90 % 15 = 0, so it is due.
        /// </summary>
        public bool isRunTime(DateTime testTime)
        {
            if (testTime.Hour == m_startTime.Hour
                && testTime.Minute == m_startTime.Minute)
            {
                return true;
            }

            if (m_bMulti)
            {
                if (m_sHoursMins == "Mins")
                {
                    TimeSpan dif = testTime.Subtract(m_startTime);

                    // The cast truncates, so a test time of 09:30:45 still counts as 90 minutes
                    // after 08:00.
                    if ((long)dif.TotalMinutes % m_lInterval == 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // hourly
                    if ((long)testTime.Subtract(m_startTime).TotalMinutes % (m_lInterval * 60) == 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }

            return false;
        }
        
    }
}
