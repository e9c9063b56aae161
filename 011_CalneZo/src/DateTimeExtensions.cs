/*
 * Extension methods that turn database columns and text into DateTime values and back. The
 * GetValue overloads read a named column from an OleDbDataReader and return the caller's default
 * when it is DBNull. Truncate rounds a time down to a whole multiple of a span. ToJulianDate and
 * FromJulian convert between calendar dates and day numbers. The ConvertFromPDS overloads parse
 * slash-separated day/month/year text with an optional hour:minute part. No method keeps state
 * between calls.
 */
using System.Data.OleDb;
using System;

namespace CalneZo
{
    public static class DateTimeExtensions
    {
        public static DateTime GetValue(this DateTime s, OleDbDataReader reader, string name, DateTime def)
        {
            // GetOrdinal throws if the reader has no column of that name, so a missing column is
            // an error rather than a reason to return def.
            int col = reader.GetOrdinal(name);

            if (!reader.IsDBNull(col)) 
                return reader.GetDateTime(col);
            else
                return def;
        }

        public static DateTime? GetValue(this DateTime? s, OleDbDataReader reader, string name, DateTime? def)
        {
            int col = reader.GetOrdinal(name);

            if (!reader.IsDBNull(col))
                return reader.GetDateTime(col);
            else
                return def;
        }

        public static DateTime Truncate(this DateTime dateTime, TimeSpan timeSpan)
        {
            // A zero span would make the modulo below divide by zero, so the value is returned
            // unchanged.
            if (timeSpan == TimeSpan.Zero) return dateTime;
            if (dateTime == DateTime.MinValue || dateTime == DateTime.MaxValue) return dateTime; // do not modify "guard" values
            // Subtracts the remainder of the ticks modulo the span: with a 15-minute span,
            // 10:37:45 loses 7:45 and becomes 10:30:00.
            return dateTime.AddTicks(-(dateTime.Ticks % timeSpan.Ticks));
        }

        public static uint ToJulianDate(this DateTime s)
        {
            int jdn = 0;
            int y = s.Year;
            int m = s.Month;
            int d = s.Day;

            // Shifts the year to start in March, so March is month 0 and February is 11. January
            // and February count in the previous year, which puts any leap day at the end of the
            // shifted year.
            if (s.Month > 2)
                m = s.Month - 3;
            else
            {
                m = s.Month + 9;
                y--;
            }

            int c = y / 100;
            int yc = y - 100 * c;
            // Sums the days in whole centuries (146097 per four centuries), the days in whole
            // years of the century (1461 per four years), the days in whole shifted months, the
            // day of the month and a fixed offset. Integer division drops the fractional leap
            // days.
            jdn = 146097 * c / 4 + 1461 * yc / 4 + (153 * m + 2) / 5 + (d + 1721119);

            return (uint)jdn;
        }

        public static DateTime? FromJulian(this DateTime? s, int jDate, int time)
        {
            try
            {
                DateTime _dt;
                // Day number 2440588 maps to midnight 1970-01-01, and each number above it adds
                // 86400 seconds, one day.
                _dt = new DateTime(1970, 1, 1).AddSeconds((double)(jDate - 2440588) * 86400);
                // time is seconds since midnight: 3725 gives 1 hour, 2 minutes and 5 seconds.
                _dt = _dt.AddHours(time / 3600);
                _dt = _dt.AddMinutes((time % 3600) / 60);
                _dt = _dt.AddSeconds(time % 60);
                return _dt;
            }
            catch
            {
            }
            // Any exception, such as a result outside the DateTime range, ends here and yields
            // null.
            return null;
        }

        public static DateTime ConvertFromPDS(this DateTime s, string date, DateTime def)
        {
            if (date != null)
            {
                // One space-separated part is read as day/month/year; two parts add hour:minute,
                // with seconds set to 0. A null string or any other shape returns def.
                string[] datesInfo = date.Split(new char[] { ' ' });
                if(datesInfo.Length == 1)
                {
                    string[] dayInfo = datesInfo[0].Split(new char[] { '/' });
                    if (dayInfo.Length == 3)
                    {
                        // The parts come in day, month, year order. Non-numeric parts make
                        // Convert.ToInt32 throw and impossible values make the constructor throw;
                        // neither case returns def.
                        return new DateTime(Convert.ToInt32(dayInfo[2]), Convert.ToInt32(dayInfo[1]), Convert.ToInt32(dayInfo[0]));
                    }
                }
                else if(datesInfo.Length == 2)
                {
                    string[] dayInfo = datesInfo[0].Split(new char[] { '/' });
                    string[] timeInfo = datesInfo[1].Split(new char[] { ':' });
                    if (dayInfo.Length == 3 && timeInfo.Length == 2)
                    {
                        return new DateTime(Convert.ToInt32(dayInfo[2]), Convert.ToInt32(dayInfo[1]), Convert.ToInt32(dayInfo[0]), Convert.ToInt32(timeInfo[0]), Convert.ToInt32(timeInfo[1]), 0);
                    }
                }
            }
            return def;
        }

        /// <summary>
        /// Parses the same way as the non-nullable overload, but returns a nullable so that def can
        /// be null.
        /// </summary>
        public static DateTime? ConvertFromPDS(this DateTime? s, string date, DateTime? def)
        {
            if (date != null)
            {
                string[] datesInfo = date.Split(new char[] { ' ' });
                if (datesInfo.Length == 1)
                {
                    string[] dayInfo = datesInfo[0].Split(new char[] { '/' });
                    if (dayInfo.Length == 3)
                    {
                        return new DateTime(Convert.ToInt32(dayInfo[2]), Convert.ToInt32(dayInfo[1]), Convert.ToInt32(dayInfo[0]));
                    }
                }
                else if (datesInfo.Length == 2)
                {
                    string[] dayInfo = datesInfo[0].Split(new char[] { '/' });
                    string[] timeInfo = datesInfo[1].Split(new char[] { ':' });
                    if (dayInfo.Length == 3 && timeInfo.Length == 2)
                    {
                        return new DateTime(Convert.ToInt32(dayInfo[2]), Convert.ToInt32(dayInfo[1]), Convert.ToInt32(dayInfo[0]), Convert.ToInt32(timeInfo[0]), Convert.ToInt32(timeInfo[1]), 0);
                    }
                }
            }
            return def;
        }
    }
}
