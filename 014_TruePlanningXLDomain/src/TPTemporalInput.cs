/*
 * Describes a time-phased input by type, spread, scale, a first-period string and its per-period
 * values. It also turns the first period into a DateTime and the value list into a period count.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningXLDomain
{
    public class TPTemporalInput
    {
        public string Type { get; set; }
        public string Spread { get; set; }
        public string Scale { get; set; }
        public string FirstPeriod { get; set; }
        public List<string> Values { get; set; }

        /// <summary>
        /// Gets the start date from the first period.
        /// </summary>
        public DateTime GetStartDate()
        {
            // DateTime.MinValue is what comes back when FirstPeriod is null or empty, standing for
            // no start date.
            DateTime date = DateTime.MinValue;
            if (!String.IsNullOrEmpty(FirstPeriod))
            {
                // The text is split on hyphens into year, month and day; fewer than three parts
                // makes the indexing below throw.
                string[] dates = FirstPeriod.Split(new Char[] { '-' });

                int year = 0, month = 0, day = 0;
                string sMonth = dates[1];
                string sDay = dates[2];
                // A leading zero is dropped by keeping only the second character, so "03" becomes
                // "3" and anything after the second character is ignored.
                if (sMonth[0] == '0')
                {
                    sMonth = sMonth[1].ToString();
                }
                if (sDay[0] == '0')
                {
                    sDay = sDay[1].ToString();
                }

                // A part that doesn't parse as an integer throws a plain Exception quoting the
                // whole FirstPeriod; numbers out of range, such as month 13, fail instead in the
                // DateTime constructor.
                if (!int.TryParse(dates[0], out year))
                    throw new Exception(string.Format("FirstPeriod improperly formed: {0}", FirstPeriod));

                if (!int.TryParse(sMonth, out month))
                    throw new Exception(string.Format("FirstPeriod improperly formed: {0}", FirstPeriod));

                if (!int.TryParse(sDay, out day))
                    throw new Exception(string.Format("FirstPeriod improperly formed: {0}", FirstPeriod));

                date = new DateTime(year, month, day);
            }
            return date;
        }

        /// <summary>
        /// Gets the count of time periods of a temporal input.
        /// </summary>
        public int GetTimePeriodCount()
        {
            // Values has no default, so calling this before it is assigned throws.
            return Values.Count();
        }
    }
}
