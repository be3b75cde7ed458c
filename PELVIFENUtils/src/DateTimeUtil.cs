using System;
using System.Globalization;

namespace PELVIFEN.Utils.Text
{
    /// <summary>
    /// Dates as stored in the settings, such as the licence's expiry: one fixed format, whatever
    /// the thread's culture.
    /// </summary>
    public class DateTimeUtil
    {
        private const string DateFormat = "yyyy-MM-dd";

        public static string toDateString(DateTime date)
        {
            return date.ToString(DateFormat, CultureInfo.InvariantCulture);
        }

        public static DateTime parseDate(string date)
        {
            return DateTime.ParseExact(date, DateFormat, CultureInfo.InvariantCulture);
        }
    }
}
