/*
 * Converts between the Gregorian (AD) calendar and Bikram Sambat (BS). BS months have no rule:
 * each year's twelve month lengths come from the published BS calendar table below, counted
 * from the anchor BS 2000-01-01 = AD 1943-04-14. The database keeps AD dates; BS is for screen
 * and print only. ToBS never throws and returns "" outside the table; FromAD and ToAD throw
 * ArgumentOutOfRangeException there.
 */
global using Zenretra.Nepali;
using System;
using System.Globalization;

namespace Zenretra.Nepali
{
    /// <summary>
    /// Every BS date is located by day offsets from Anchor: YearStart gives the offset of each
    /// year's first day, and a walk through that year's Table row gives the month and day.
    /// </summary>
    public static class NepaliDate
    {
        /// <summary>
        /// Row 0 of Table is this year and Anchor is its first day, so this constant, Anchor and
        /// the first Table row have to stay consistent with each other.
        /// </summary>
        public const int FirstYear = 2000;
        /// <summary>
        /// Must equal FirstYear plus the number of Table rows minus one; BuildYearStarts reads one
        /// row per year up to this value, so raising it without adding rows makes the type
        /// initializer fail with an index error.
        /// </summary>
        public const int MaxYear = 2099;

        /// <summary>
        /// AD date of 1 Baisakh FirstYear, which is day offset 0 for every conversion below.
        /// </summary>
        static readonly DateTime Anchor = new DateTime(1943, 4, 14);

        /// <summary>
        /// English month names in BS order; a one-based month m is shown as Months[m - 1].
        /// </summary>
        public static readonly string[] Months =
        {
            "Baisakh", "Jestha", "Ashadh", "Shrawan", "Bhadra", "Ashwin",
            "Kartik", "Mangsir", "Poush", "Magh", "Falgun", "Chaitra"
        };

        // Month lengths, one row per BS year from 2000 to MaxYear.
        static readonly byte[,] Table =
        {
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 }, // 2000
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 }, // 2010
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 }, // 2020
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 32, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 }, // 2030
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 30, 32, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 }, // 2040
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 }, // 2050
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 32, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 }, // 2060
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 30, 32, 31, 32, 31, 31, 29, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 29, 30, 30, 29, 30, 30 }, // 2070
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 31 },
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 31, 32, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 29, 30, 30 }, // 2080
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 29, 30, 30 },
            { 31, 31, 32, 31, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 31, 32, 31, 32, 30, 31, 30, 30, 29, 30, 30, 30 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 30, 29, 30, 30, 30 },
            { 30, 31, 32, 32, 30, 31, 30, 30, 29, 30, 30, 30 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30 }, // 2090
            { 31, 31, 32, 31, 31, 31, 30, 30, 29, 30, 30, 30 },
            { 30, 31, 32, 32, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 30, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 31, 31, 32, 31, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 30, 30, 30, 30 },
            { 30, 31, 32, 32, 31, 30, 30, 29, 30, 29, 30, 30 },
            { 31, 32, 31, 32, 31, 30, 30, 30, 29, 30, 30, 30 },
            { 31, 31, 32, 31, 31, 31, 29, 30, 29, 30, 29, 31 },
            { 31, 31, 32, 31, 31, 31, 30, 29, 29, 30, 30, 30 }  // 2099
        };

        // Days from the anchor to 1 Baisakh of each year; the last entry is the day after MaxYear.
        static readonly int[] YearStart = BuildYearStarts();

        /// <summary>
        /// Builds running totals of year lengths. starts[0] is 0 and starts[i + 1] = starts[i] +
        /// the length of year FirstYear + i. It runs from YearStart's initializer, and static
        /// initializers run in textual order, so Table must stay declared above YearStart or this
        /// method finds it null.
        /// </summary>
        static int[] BuildYearStarts()
        {
            int n = MaxYear - FirstYear + 1;
            // One extra slot so the final entry is the day offset just past MaxYear; FromAD's year
            // search relies on that sentinel.
            int[] starts = new int[n + 1];
            for (int i = 0; i < n; i++)
            {
                int len = 0;
                for (int m = 0; m < 12; m++) len += Table[i, m];
                starts[i + 1] = starts[i] + len;
            }
            return starts;
        }

        public static DateTime MinAD { get { return Anchor; } }
        /// <summary>
        /// The last total minus one is the offset of the last day of MaxYear.
        /// </summary>
        public static DateTime MaxAD { get { return Anchor.AddDays(YearStart[YearStart.Length - 1] - 1); } }

        public static int DaysInMonth(int y, int m)
        {
            if (y < FirstYear || y > MaxYear) throw new ArgumentOutOfRangeException("y", "BS year " + y + " is outside " + FirstYear + "-" + MaxYear + ".");
            if (m < 1 || m > 12) throw new ArgumentOutOfRangeException("m", "BS month " + m + " is not 1-12.");
            // The table is zero-based in both year and month, hence both subtractions.
            return Table[y - FirstYear, m - 1];
        }

        public static DateTime ToAD(int y, int m, int d)
        {
            // Validates y and m first, so the Months[m - 1] lookup in the next message cannot go
            // out of range.
            int len = DaysInMonth(y, m);
            if (d < 1 || d > len) throw new ArgumentOutOfRangeException("d", "Day " + d + " is not in " + Months[m - 1] + " " + y + ".");
            int days = YearStart[y - FirstYear];
            // Adds the lengths of the months before m in the same year. For example,
            // ToAD(FirstYear, 1, 1) adds nothing and returns Anchor.
            for (int i = 0; i < m - 1; i++) days += Table[y - FirstYear, i];
            // Day 1 is offset 0 within its month, hence d - 1.
            return Anchor.AddDays(days + d - 1);
        }

        public static void FromAD(DateTime d, out int y, out int m, out int day)
        {
            // Uses .Date, so the time of day is ignored and TotalDays is a whole number before the
            // cast.
            int days = (int)(d.Date - Anchor).TotalDays;
            // The range check also uses .Date, so any time on MaxAD's day is still accepted.
            if (d.Date < Anchor || d.Date > MaxAD) throw new ArgumentOutOfRangeException("d", "The date " + d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + " is outside the BS calendar table.");
            // Linear search for the year row. Because of the MaxAD check, days is always below the
            // sentinel entry, so i stops at or before the last row.
            int i = 0;
            while (YearStart[i + 1] <= days) i++;
            // days becomes the zero-based day within year i.
            days -= YearStart[i];
            int mi = 0;
            // Subtracts month lengths until the remainder fits the month. If the first month has
            // 30 days, offset 30 leaves mi = 1 and days = 0, which is 1 Jestha. The loop cannot
            // pass month 12 because days is less than the year's length.
            while (days >= Table[i, mi]) { days -= Table[i, mi]; mi++; }
            // Converts the zero-based indexes back to one-based year, month and day.
            y = FirstYear + i; m = mi + 1; day = days + 1;
        }

        public static string ToBS(DateTime d)
        {
            // Checks the range here, so FromAD's exception is never reached from ToBS and
            // out-of-range dates give "" instead.
            if (d.Date < Anchor || d.Date > MaxAD) return string.Empty;
            int y, m, day;
            FromAD(d, out y, out m, out day);
            // Zero-padded, invariant digits. For example, Anchor gives "2000-01-01".
            return y.ToString("0000", CultureInfo.InvariantCulture) + "-" + m.ToString("00", CultureInfo.InvariantCulture) + "-" + day.ToString("00", CultureInfo.InvariantCulture);
        }

        /// <summary>DateTime, or text whose first ten characters are an AD yyyy-MM-dd date;
        /// anything else gives "".</summary>
        public static string ToBS(object o)
        {
            // A boxed DateTime is unboxed directly. Any other type, including null, falls through
            // to the string test.
            if (o is DateTime) return ToBS((DateTime)o);
            string s = o as string;
            // Null, non-string or shorter-than-ten input gives "" rather than an exception.
            if (s == null || s.Length < 10) return string.Empty;
            DateTime d;
            // Only the first ten characters are parsed, so a stored value such as "2024-01-15
            // 10:30:00" still converts. A failed parse gives "".
            if (!DateTime.TryParseExact(s.Substring(0, 10), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return string.Empty;
            return ToBS(d);
        }

        /// <summary>For example "1 Shrawan 2082".</summary>
        public static string LongBS(DateTime d)
        {
            int y, m, day;
            // Unlike ToBS, this throws ArgumentOutOfRangeException for dates outside the table.
            FromAD(d, out y, out m, out day);
            // No zero padding: day and year are printed as plain integers.
            return day + " " + Months[m - 1] + " " + y;
        }

        /// <summary>Reads typed BS text yyyy-mm-dd and gives the AD date; false when the text or
        /// the date is not valid.</summary>
        public static bool TryParseBS(string s, out DateTime ad)
        {
            // On every false return ad is left as DateTime.MinValue.
            ad = DateTime.MinValue;
            // Null becomes empty text. Only outer whitespace is trimmed; text with no dash splits
            // into one piece and fails the count check.
            string[] p = (s ?? string.Empty).Trim().Split('-');
            int y, m, d;
            // NumberStyles.None allows digits only, so a sign, inner spaces or an empty part
            // between dashes fail. "2080-4-1" is accepted because padding is not required.
            if (p.Length != 3
                || !int.TryParse(p[0], NumberStyles.None, CultureInfo.InvariantCulture, out y)
                || !int.TryParse(p[1], NumberStyles.None, CultureInfo.InvariantCulture, out m)
                || !int.TryParse(p[2], NumberStyles.None, CultureInfo.InvariantCulture, out d)) return false;
            // Repeats the checks made by DaysInMonth and ToAD so that invalid input returns false
            // instead of throwing.
            if (y < FirstYear || y > MaxYear || m < 1 || m > 12 || d < 1 || d > Table[y - FirstYear, m - 1]) return false;
            // Cannot throw here, because every condition ToAD checks has just passed.
            ad = ToAD(y, m, d);
            return true;
        }
    }
}
