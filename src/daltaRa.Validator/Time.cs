/*
 * Checks whether a string is an hour or an hour:minute time of day by testing each digit against
 * fixed sets of allowed characters, without parsing numbers. ValidateTime splits on the colon and
 * hands the pieces to ValidateHour and ValidateMinute, which choose per-position checks by segment
 * length. The shared _defaultNullResult decides the answer for any segment the common helper
 * reports as null or empty.
 */
using System;
using System.Linq;
using daltaRa.Common;

namespace daltaRa.Validator
{
    public static class Time
    {
        /// <summary>
        /// Returned by both segment validators when the helper reports the segment null or empty.
        /// </summary>
        private static bool _defaultNullResult = true;

        public static bool ValidateTime(string str)
        {
            if (CommonMethods.IsNullOrEmpty(str))
                return false;
            var ret = str.Contains(":");
            if (ret)
            {
                // Only the first two segments are examined; anything after a second colon is not
                // checked.
                var arr = str.Split(new char[] { ':' });
                string hour = arr[0];
                string min = arr[1];
                return ValidateHour(hour) && ValidateMinute(min);
            }
            else
            {
                return ValidateHour(str);
            }
        }

        public static bool ValidateHour(string str)
        {
            if (CommonMethods.IsNullOrEmpty(str))
                return _defaultNullResult;
            int len = str.Length;
            if (len == 1)
                return CheckHour1(str);
            else if (len == 2)
            {
                string firstDigit = str.Substring(0, 1);
                string secondDigit = str.Substring(1, 1);
                // The second digit is limited by the first: "19" passes, but "24" fails because a
                // leading 2 allows only 0-3.
                return CheckHour1(firstDigit) && CheckHour2(firstDigit, secondDigit);
            }
            else
                return false;
        }

        public static bool ValidateMinute(string str)
        {
            if (CommonMethods.IsNullOrEmpty(str))
                return _defaultNullResult;
            int len = str.Length;
            if (len == 1)
                return CheckMinute1(str);
            else if (len == 2)
            {
                string firstDigit = str.Substring(0, 1);
                string secondDigit = str.Substring(1, 1);
                // Two digits accept 00 through 59.
                return CheckMinute1(firstDigit) && CheckMinute2(secondDigit);
            }
            else
                return false;
        }

        private static bool CheckMinute1(string str)
        {
            // Callers pass single characters, so the substring Contains acts as a membership test.
            return @"012345".Contains(str);
        }

        private static bool CheckMinute2(string str)
        {
            return @"0123456789".Contains(str);
        }

        private static bool CheckHour1(string str)
        {
            return @"012".Contains(str);
        }

        private static bool CheckHour2(string strHr1, string strHr2)
        {
            const string hour2 = @"0123456789";
            const string hour2_2 = @"0123";
            if (strHr1 == "0" || (strHr1 == "1"))
                return hour2.Contains(strHr2);
            else if (strHr1 == "2")
                return hour2_2.Contains(strHr2);
            else
                return false;
        }
    }
}
