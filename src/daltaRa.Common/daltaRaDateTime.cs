using System;
using System.Globalization;

namespace daltaRa.Common
{
    /// <summary>
    /// A date and time with the program's text forms. The standard form ("yyyy-MM-dd HH:mm:ss")
    /// is what the program stores and parses back with DateTime.Parse, in any culture; the display
    /// forms use day, month name and year ("1/Jun/2024").
    /// </summary>
    public class daltaRaDateTime
    {
        public const string DEFAULT_DATE_TIME = "1900-01-01 00:00:00";
        public const string STANDARD_FORMAT = "yyyy-MM-dd HH:mm:ss";
        public const string DATE_ONLY_FORMAT = "d/MMM/yyyy";

        public static readonly string[] months = { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };

        private DateTime m_date;

        /// <summary>
        /// Now.
        /// </summary>
        public daltaRaDateTime()
        {
            Clear();
        }

        /// <summary>
        /// The date a text gives, in the current culture or else the invariant one; an empty or
        /// unreadable text gives now.
        /// </summary>
        public daltaRaDateTime(string date)
        {
            m_date = Parse(date);
        }

        /// <summary>
        /// Resets the date to now.
        /// </summary>
        public void Clear()
        {
            m_date = DateTime.Now;
        }

        public DateTime MakeDateTime()
        {
            return m_date;
        }

        public long GetTicks()
        {
            return m_date.Ticks;
        }

        public int GetYear()
        {
            return m_date.Year;
        }

        /// <summary>
        /// Takes the date a text gives (as the constructor does) and returns it in the standard
        /// form.
        /// </summary>
        public string MakeDateStringFromStringDate(string date)
        {
            m_date = Parse(date);
            return GetStandardDateString();
        }

        public string GetStandardDateString(bool universalTime = false)
        {
            return (universalTime ? m_date.ToUniversalTime() : m_date).ToString(STANDARD_FORMAT, CultureInfo.InvariantCulture);
        }

        public string GetStandardDateStringMidnight()
        {
            return m_date.Date.ToString(STANDARD_FORMAT, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// "1/Jun/2024", with " 13:05:09" after it when withTime is set.
        /// </summary>
        public string GetDateString(bool withTime)
        {
            return m_date.ToString(withTime ? DATE_ONLY_FORMAT + " HH:mm:ss" : DATE_ONLY_FORMAT, CultureInfo.InvariantCulture);
        }

        public string GetDateOnlyString()
        {
            return GetDateString(false);
        }

        /// <summary>
        /// The standard form of the date days after this one.
        /// </summary>
        public string CreateFutureDate_Days(int days)
        {
            return m_date.AddDays(days).ToString(STANDARD_FORMAT, CultureInfo.InvariantCulture);
        }

        public override string ToString()
        {
            return GetStandardDateString();
        }

        private static DateTime Parse(string date)
        {
            DateTime result;
            if (!string.IsNullOrEmpty(date)
                && (DateTime.TryParse(date, CultureInfo.CurrentCulture, DateTimeStyles.None, out result)
                    || DateTime.TryParse(date, CultureInfo.InvariantCulture, DateTimeStyles.None, out result)))
                return result;
            return DateTime.Now;
        }
    }
}
