using System;

namespace LanleRen
{
    /// <summary>
    /// A deadline a number of seconds away. Setting TimeOutSeconds starts the wait again from now,
    /// and TimerNowDue turns true once the deadline has passed.
    /// </summary>
    public class WaitTimer
    {
        private DateTime m_dtDue;

        //-----------------------------------------------------------------------
        public WaitTimer(int iTimeOutSeconds)
        {
            TimeOutSeconds = iTimeOutSeconds;
        }

        //-----------------------------------------------------------------------
        public int TimeOutSeconds
        {
            set { m_dtDue = DateTime.UtcNow.AddSeconds(value); }
        }

        //-----------------------------------------------------------------------
        public bool TimerNowDue
        {
            get { return DateTime.UtcNow >= m_dtDue; }
        }
    }
}
