/*
 * Formats a TimeSpan as colon-separated hours, minutes and optional seconds, building the text
 * right to left by inserting each zero-padded part at the front.
 */
using System;
using System.Text;

namespace Extensions
{
    public static class TimeSpanExtension
    {
        public static String TsToString(this TimeSpan ts, bool seconds)
        {
            var elapsedTime = new StringBuilder();
            // Seconds are added first because each later part is prepended before them.
            if (seconds)
            {
                if (ts.Seconds < 10)
                    elapsedTime.Insert(0, ":0" + ts.Seconds);
                else
                    elapsedTime.Insert(0, ":" + ts.Seconds);
            }

            if (ts.Minutes < 10)
                elapsedTime.Insert(0, ":0" + ts.Minutes);
            else
                elapsedTime.Insert(0, ":" + ts.Minutes);

            // Days are folded into hours, so 1 day 3 h 5 min gives "27:05".
            int hours = ts.Hours + (ts.Days * 24);
            if (hours < 10)
                elapsedTime.Insert(0, "0" + hours);
            else
                elapsedTime.Insert(0, hours);

            return elapsedTime.ToString();
        }
    }
}
