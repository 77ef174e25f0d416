/*
 * Converts between OLE Automation date serials (whole days counted from 30 December 1899, with the
 * time as the day fraction) and calendar fields, and finds the Japanese era and era year for a
 * serial. A serial enters through SetDate(double), which stores it and calls ConvertSerialToTm.
 * That method applies the Excel-style shift and the millisecond rounding, then splits the serial
 * with TmFromOleDate into the internal* fields. The year/month/day constructors go through
 * OleDateFromTm instead and fill only date. The static Nengo table is shared by every instance,
 * its start serials are filled by Init on first construction, and GetWareki and GetNengo compare
 * the current date field against it.
 */
using System;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// One era entry: the serial of its first day, a one-letter code, a one-kanji short name and
    /// the full name; GetNengo picks among the three names.
    /// </summary>
    internal struct Nengo
    {
        internal double date;
        internal string alpha;
        internal string shorten;
        internal string normal;

        public Nengo(double d, string a, string s, string n)
        {
            date = d;
            alpha = a;
            shorten = s;
            normal = n;
        }
    };

    internal partial class FormatDateTime
    {
        #region Constant

        /// <summary>
        /// Bounds of the OLE Automation range, 1 January 100 and 31 December 9999; TmFromOleDate
        /// rejects serials outside them.
        /// </summary>
        private const int MIN_DATE = -657434;
        private const int MAX_DATE = 2958465;
        /// <summary>
        /// Half a second as a fraction of a day, 1/172800; ConvertSerialToTm adds it before
        /// truncation so the fields round to the nearest unit instead of dropping it.
        /// </summary>
        private const double HALF_SECOND = (1.0 / (2.0 * 24.0 * 60.0 * 60.0));

        #endregion

        #region Field

        internal double date;
        internal ushort internalYear;
        internal ushort internalMonth;
        internal ushort internalDay;
        internal ushort internalHour;
        internal ushort internalMinute;
        internal ushort internalSecond;
        internal ushort internalMilliSecond;
        /// <summary>
        /// Last serial passed to SetDate(double); -1 means none has been set, which lets the
        /// DigitDisplayMilliSecond setter skip recomputing.
        /// </summary>
        private double internalDate = -1;
        /// <summary>
        /// Number of millisecond digits, 0 to 3, which sets how finely ConvertSerialToTm rounds.
        /// </summary>
        private int digitDisplayMilliSecond;

        /// <summary>
        /// Cumulative days before each month of a non-leap year, indexed by 1-based month: entry
        /// m-1 is the day count before month m, and entry m is the count through its end.
        /// </summary>
        internal static int[] rgMonthDays = new int[] {
            0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, 365 };

        internal static string[] veryShortMonth = new string[] { "J", "F", "M", "A", "M", "J", "J", "A", "S", "O", "N", "D" };
        internal static string[] shortMonth = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
        internal static string[] normalMonth = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };

        internal static string[] shortWeek = new string[] { "土", "日", "月", "火", "水", "木", "金" };
        internal static string[] longWeek = new string[] { "土曜日", "日曜日", "月曜日", "火曜日", "水曜日", "木曜日", "金曜日" };
        internal static string[] shortWeekAlpha = new string[] { "Sat", "Sun", "Mon", "Tue", "Wed", "Thu", "Fri" };
        internal static string[] longWeekAlpha = new string[] { "Saturday", "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday" };

        /// <summary>
        /// Eras from newest to oldest; the lookups scan forward and stop at the first era whose
        /// start is not after the date, so this order must be kept. The start serials are 0 here
        /// and are set by Init.
        /// </summary>
        internal static Nengo[] Nengo = new Nengo[] {
											new Nengo(0, "R", "令", "令和"),
											new Nengo(0, "H", "平", "平成"),
											new Nengo(0, "S", "昭", "昭和"),
											new Nengo(0, "T", "大", "大正"),
											new Nengo(0, "M", "明", "明治")
										};
        #endregion

        #region Constructor

        public FormatDateTime()
        {
            Init();
        }

        public FormatDateTime(double d)
        {
            Init();
            SetDate(d);
        }

        public FormatDateTime(ushort year, ushort month, ushort day)
        {
            Init();
            SetDate(year, month, day, 0, 0, 0);
        }

        public FormatDateTime(ushort year, ushort month, ushort day, ushort hour, ushort minute, ushort second)
        {
            Init();
            SetDate(year, month, day, hour, minute, second);
        }

        #endregion

        #region Property

        internal int DigitDisplayMilliSecond
        {
            get
            {
                return digitDisplayMilliSecond;
            }
            set
            {
                // Values outside 0 to 3 are ignored without error.
                if (value < 0 || value > 3)
                    return;
                if (value != digitDisplayMilliSecond)
                {
                    digitDisplayMilliSecond = value;
                    // The fields are recomputed from the stored serial only when one has been set,
                    // because the rounding step depends on the digit count.
                    if (internalDate == -1)
                        return;
                    ConvertSerialToTm();
                }
            }
        }

        #endregion

        #region Function

        /// <summary>
        /// Era year is the current year minus the era's first calendar year plus one; a date in
        /// 2020 under Reiwa (begun 2019) gives 2, and 1 May 2019 itself gives 1.
        /// </summary>
        public ushort GetWareki()
        {
            int i;
            for (i = 0; i < Nengo.Length; i++)
                if (date >= Nengo[i].date)
                    break;
            // Steps back one entry when the matched era has no full name.
            if (Nengo[i].normal == null)
                i--;

            // The era start serial is decoded through a new instance to get its calendar year.
            FormatDateTime dt = new FormatDateTime(Nengo[i].date);
            return (ushort)(internalYear - dt.internalYear + 1);
        }

        public string GetNengo(int length)
        {
            int i;
            for (i = 0; i < Nengo.Length; i++)
                if (date >= Nengo[i].date)
                    break;
            if (Nengo[i].normal == null)
                i--;

            // 1 returns the letter code, 2 the one-kanji name and anything else the full name; a
            // date in 1990 gives "H", "平" or "平成".
            switch (length)
            {
                case 1:
                    return Nengo[i].alpha;
                case 2:
                    return Nengo[i].shorten;
                default:
                    return Nengo[i].normal;
            }
        }

        public bool SetDate(double d)
        {
            internalDate = d;
            return ConvertSerialToTm();
        }

        /// <summary>
        /// Rebuilds date from internalDate each time, so changes to the rounding never stack on an
        /// already adjusted value.
        /// </summary>
        private bool ConvertSerialToTm()
        {
            date = internalDate;
            // Serials below 60 move up one day, so Excel-style serial 1 becomes OLE serial 2,
            // which decodes to 1 January 1900.
            if (date < 60)
                date++;
            if (digitDisplayMilliSecond >= 0 && digitDisplayMilliSecond <= 3)
            {
                double half_sec;
                // Negative serials carry their time as a magnitude, so the half step takes the
                // serial's sign to enlarge the time part in either case.
                if (date > 0)
                    half_sec = HALF_SECOND;
                else
                    half_sec = -HALF_SECOND;
                // With 0 digits, half a second is added, so 10:00:00.6 becomes 10:00:01 once
                // truncated; with 3 digits, half a millisecond is added.
                date += half_sec / Math.Pow(10, digitDisplayMilliSecond);
            }

            tm tmDest = new tm();
            // On failure the fields below are still copied, from the unfilled tm.
            bool ret = TmFromOleDate(date, ref tmDest);

            internalYear = (ushort)tmDest.tm_year;
            internalMonth = (ushort)tmDest.tm_mon;
            internalDay = (ushort)tmDest.tm_mday;
            internalHour = (ushort)tmDest.tm_hour;
            internalMinute = (ushort)tmDest.tm_min;
            internalSecond = (ushort)tmDest.tm_sec;
            internalMilliSecond = (ushort)tmDest.tm_millisec;

            return ret;
        }

        /// <summary>
        /// Fills the shared era start serials once; the Heisei entry still being 0 shows that this
        /// has not happened yet.
        /// </summary>
        private void Init()
        {
            if (Nengo[(int)FormatDateTime.Wareki.Heisei].date == 0)
            {
                // Set to a nonzero value before the helper instances below are constructed, since
                // each constructor calls Init again and would otherwise recurse without end.
                Nengo[(int)FormatDateTime.Wareki.Heisei].date = 1; // dummy
                // Each helper uses the year/month/day constructor, whose date field is the OLE
                // serial of that day at midnight.
                Nengo[(int)FormatDateTime.Wareki.Reiwa].date = new FormatDateTime(2019, 5, 1).date;
                Nengo[(int)FormatDateTime.Wareki.Heisei].date = new FormatDateTime(1989, 1, 8).date;
                Nengo[(int)FormatDateTime.Wareki.Showa].date = new FormatDateTime(1926, 12, 25).date;
                Nengo[(int)FormatDateTime.Wareki.Taisho].date = new FormatDateTime(1912, 7, 30).date;
                Nengo[(int)FormatDateTime.Wareki.Meiji].date = new FormatDateTime(1868, 1, 1).date;
            }
        }

        /// <summary>
        /// Sets only date; the internal* fields keep whatever they held.
        /// </summary>
        private bool SetDate(ushort year, ushort month, ushort day, ushort hour, ushort minute, ushort second)
        {
            return OleDateFromTm(year, month, day, hour, minute, second, ref date);
        }

        /// <summary>
        /// Builds an OLE serial from calendar fields; it returns false and leaves dest untouched on
        /// a year above 9999, a month outside 1 to 12, or an out-of-range day or time.
        /// </summary>
        private static bool OleDateFromTm(ushort year, ushort month, ushort day, ushort hour, ushort minute, ushort second, ref double dest)
        {
            /* Validate year and month (ignore day of week and milliseconds) */
            if (year > 9999 || month < 1 || month > 12)
            {
                return false;
            }

            /* Check for leap year and set the number of days in the month */
            bool bLeapYear = ((((year) & 3) == 0) && (((year) % 100 != 0) || ((year) % 400 == 0)));
            // The month length comes from the cumulative table, and the extra day is granted only
            // for 29 February in a leap year, so 29 February 2023 fails validation.
            int nDaysInMonth = rgMonthDays[month] - rgMonthDays[month - 1] + ((bLeapYear && day == 29 && month == 2) ? 1 : 0);

            /* Finish validating the date */
            if (day < 1 || day > nDaysInMonth || hour > 23 || minute > 59 || second > 59)
            {
                return false;
            }

            /* Cache the date in days and time in fractional days */
            long lDate = year * 365L + year / 4 - year / 100 + year / 400 + rgMonthDays[month - 1] + day;

            // year / 4 and the related terms already count this year's leap day, which has not yet
            // occurred in January or February. For 1899-12-30: 693135 + 474 - 18 + 4 + 334 + 30 =
            // 693959, which the offset below turns into 0.
            if (month <= 2)
            {
                /* No expression for leap year when counting days */
                if (bLeapYear)
                    lDate--;
            }

            /* Offset so that 30 December 1899 is 0 */
            lDate -= 693959L;

            // Time as a fraction of a day, so 18:00:00 gives 0.75; for negative serials it is
            // subtracted.
            double dblTime = ((long)hour * 3600L + (long)minute * 60L + (long)second) / 86400.0;

            /* Combine the whole part */
            dest = lDate + ((lDate >= 0.0) ? dblTime : -dblTime);

            return true;
        }

        /// <summary>
        /// Splits a serial into calendar fields; the month is 1-based and the year is the full
        /// year.
        /// </summary>
        private static bool TmFromOleDate(double sourceDate, ref tm dest)
        {
            if (sourceDate > MAX_DATE || sourceDate < MIN_DATE)
                return false;

            bool blLeapAdjustment = true;

            double tmpDate = sourceDate;

            /* Break date into day count and fractional part */
            long nDays = (long)tmpDate + 693959L;
            double dblDate = Math.Abs(tmpDate);
            // Seconds since midnight come from the fractional part of the absolute value, since
            // negative serials store their time as a positive fraction.
            double dblTime = ((Math.Abs(dblDate)) - Math.Floor(Math.Abs(dblDate))) * 86400;

            /* Day of week is easy */
            dest.tm_wday = (int)((nDays - 1) % 7L) + 1;

            /* Leap years every 4 yrs except centuries not multiples of 400. */
            long nLeap4 = nDays / 146097L;
            // Peels off whole 400-year cycles (146097 days), then centuries (36524), four-year
            // blocks (1461) and years (365), and the counts are recombined into tm_year.
            nDays %= 146097L;
            long nLeap3 = (nDays - 1) / 36524L;
            long nLeap2;

            if (nLeap3 != 0)
            {
                nDays = (nDays - 1) % 36524L;
                nLeap2 = (nDays + 1) / 1461L;

                if (nLeap2 != 0)
                {
                    nDays = (nDays + 1) % 1461L;
                }
                else
                {
                    /* Jan-Feb, 75, 79, 83... */

                    blLeapAdjustment = false;
                    // This branch is the first four-year block of a century not divisible by 400;
                    // that block's first year, such as 1900, is not leap.
                    nDays %= 1461L;
                }
            }
            else
            {
                /* Jan-Feb, 1899, 1903, 07... , 1999, 2003... */

                nLeap2 = nDays / 1461L;

                nDays %= 1461L;
            }

            long nPreLeap;
            // In a block led by a leap year, the first year has 366 days, so the count is offset
            // by one before dividing by 365.
            if (blLeapAdjustment)
            {
                nPreLeap = (nDays - 1) / 365L;
                if (nPreLeap != 0)
                    nDays = (nDays - 1) % 365L;
            }
            else
            {
                nPreLeap = nDays / 365L;
                nDays %= 365L;
            }

            dest.tm_yday = (int)nDays + 1;
            // Serial 0 gives nDays 693959, split into 4 cycles, 2 centuries, 24 blocks and 3
            // years, so the year is 1899 and the 0-based day is 363, later read as 30 December.
            dest.tm_year = (int)(nLeap4 * 400L + nLeap3 * 100L + nLeap2 * 4L + nPreLeap);

            bool skipDayAdj = false;
            if (nPreLeap == 0 && blLeapAdjustment)
            {
                // 0-based day 59 of a leap year is 29 February; later days are shifted down one so
                // the non-leap month table applies.
                if (nDays == 59L)
                {
                    dest.tm_mon = 2;             /* February */
                    dest.tm_mday = 29;

                    skipDayAdj = true;
                }
                else
                {
                    if (nDays >= 59L)       /* 1-Mar->60L in nonleap year */
                        nDays--;
                }
            }

            if (!skipDayAdj)
            {
                nDays += 1;                            /* all other cases */

                /* Extract month */
                dest.tm_mon = (int)((nDays >> 5) + 1);   /* approximate month */
                // The month guess is day-of-year / 32 + 1, raised until it fits; day 60 of a
                // non-leap year guesses 2, then moves to 3 because 60 > 59, giving 1 March.
                while (nDays > rgMonthDays[dest.tm_mon])
                    dest.tm_mon += 1;        /* adjust */

                /* Extract day of month */
                dest.tm_mday = (int)(nDays - rgMonthDays[dest.tm_mon - 1]);
            }

            /* Like VC++, time-less dates are set to all zeros in the tm struct */
            if (dblTime == 0.0)
            {
                dest.tm_hour = dest.tm_min = dest.tm_sec = 0;
            }
            else
            {
                /* Extract time */
                dest.tm_sec = ((int)dblTime) % 60;

                /* Extract millisec */
                dest.tm_millisec = (int)(((dblTime % 60.0) - dest.tm_sec) * 1000);

                // Minutes and hours come from the whole seconds, so 45296.2 s gives 12:34:56 with
                // about 200 ms, truncated.
                long dblTime2 = (int)dblTime;
                dest.tm_min = ((int)(dblTime2 / 60L)) % 60;
                dest.tm_hour = ((int)(dblTime2 / 60L)) / 60;
            }

            return true;
        }

        #endregion
    }
}
