/*
 * Models a reporting period (day, week, month, quarter or year) as a date, a type and a number,
 * together with long and short display strings. Every constructor ends in the two-argument
 * SetPeriodDate, which stores the date and type and derives PeriodValue and both strings from
 * them. ChangePeriodType re-derives from the stored date under a new type, and the one-argument
 * SetPeriodDate re-derives from a new date under the stored type. The string constructor turns a
 * type string and a stored PeriodValue back into a date. Equality rests on type and value alone,
 * and week numbers and month names follow the current culture.
 */
using System;

using SiteFID_Monitor;

namespace SiteFID_Monitor
{
    public class PeriodObject
    {
        /// <summary>
        /// Daily is the first member, value 0, so it is also the type of an object whose fields
        /// were never set.
        /// </summary>
        public enum PeriodObjectType
        {
            Daily,
            Weekly,
            Monthly,
            Quarterly,
            Annual
        }

        /// <summary>
        /// Meaning of PeriodValue by type: ticks for Daily, week of year for Weekly, 1 to 12 for
        /// Monthly, the year for Annual, and 1 to 4 for Quarterly.
        /// </summary>
        private long m_PeriodValue;
        private PeriodObjectType m_PeriodObjectType;
        private DateTime m_PeriodDate;

        /// <summary>
        /// These public fields are filled by SetPeriodDate and ChangePeriodType. The PeriodDate,
        /// PeriodValue, PeriodType and PeriodTypeString setters leave them as they were.
        /// </summary>
        public string PeriodDisplayStringLong;
        public string PeriodDisplayStringShort;

        /// <summary>
        /// With no arguments, the object takes the quarter that contains the current local time.
        /// </summary>
        public PeriodObject()
        {
            SetPeriodDate(DateTime.Now, PeriodObjectType.Quarterly);
        }

        public PeriodObject(DateTime dateTime, PeriodObjectType type)
        {
            SetPeriodDate(dateTime, type);
        }

        public PeriodObject(PeriodObjectType type)
        {
            SetPeriodDate(DateTime.Now, type);
        }

        /// <summary>
        /// periodValue holds what SetPeriodDate stored as PeriodValue for that type, and year
        /// supplies the year for Weekly, Monthly and Quarterly. A type string that matches nothing
        /// is read as Quarterly.
        /// </summary>
        public PeriodObject(string periodTypeAsString, long periodValue, int year)
        {
            PeriodObjectType periodType = GetPeriodTypeFromString(periodTypeAsString);
            switch (periodType)
            {
                case PeriodObjectType.Daily:
                    // Daily values are ticks, so a stored PeriodValue rebuilds the exact date and
                    // time of day; year is not used here.
                    SetPeriodDate(new DateTime(periodValue), PeriodObjectType.Daily);
                    break;
                case PeriodObjectType.Weekly:
                    try 
                    {
                        // Week N is first taken as N-1 weeks after 1 January, and moved on one week
                        // when the current culture's week rule puts 1 January in the previous year's
                        // last week. SetPeriodDate then works the week number back out under that rule.
                        System.Globalization.Calendar cal = System.Globalization.CultureInfo.CurrentCulture.Calendar;
                        System.Globalization.DateTimeFormatInfo dfi = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                        // Under the FirstDay week rule, 1 January is always week 1, so value 1
                        // needs no step. Under FirstFourDayWeek with 1 January on a Friday, that
                        // day counts as the previous year's last week, so value 1 moves on to 8
                        // January.
                        DateTime weekDate = cal.AddWeeks(new DateTime(year, 1, 1), (int)periodValue - 1);
                        if (cal.GetWeekOfYear(weekDate, dfi.CalendarWeekRule, dfi.FirstDayOfWeek) != periodValue)
                            weekDate = cal.AddWeeks(weekDate, 1);
                        SetPeriodDate(weekDate, PeriodObjectType.Weekly);
                    }
                    catch(Exception ex) 
                    {
                        // On failure, the object keeps its field defaults: type Daily, value 0,
                        // PeriodDate DateTime.MinValue, and null display strings.
                        LoggingService.Log('E', "Error setting new period date:" + ex.Message);
                    }
                    break;
                case PeriodObjectType.Monthly:
                    // A periodValue outside 1 to 12 makes the DateTime constructor throw
                    // ArgumentOutOfRangeException, and no catch surrounds this case.
                    SetPeriodDate(new DateTime(year, (int)periodValue, 1), PeriodObjectType.Monthly);
                    break;
                case PeriodObjectType.Annual:
                    // Here periodValue is the year itself, and the year argument is ignored.
                    SetPeriodDate(new DateTime((int)periodValue, 1, 1), PeriodObjectType.Annual);
                    break;
                default:
                    // Each quarter number maps to its first month: 1 to January, 2 to April, 3 to
                    // July, 4 to October.
                    switch (periodValue)
                    {
                        case 1:
                            SetPeriodDate(new DateTime(year, 1, 1), PeriodObjectType.Quarterly);
                            break;
                        case 2:
                            SetPeriodDate(new DateTime(year, 4, 1), PeriodObjectType.Quarterly);
                            break;
                        case 3:
                            SetPeriodDate(new DateTime(year, 7, 1), PeriodObjectType.Quarterly);
                            break;
                        case 4:
                            SetPeriodDate(new DateTime(year, 10, 1), PeriodObjectType.Quarterly);
                            break;
                        default:
                            // Any other value, 0 included, falls back to quarter 1 of the given
                            // year.
                            SetPeriodDate(new DateTime(year, 1, 1), PeriodObjectType.Quarterly);
                            break;
                    }
                    break;
            }
        }
        
        /// <summary>
        /// Returns the public field, so it shows whatever was last assigned, either directly or by
        /// a period-setting method.
        /// </summary>
        public string PeriodDisplayStringLongValue 
        {
            get
            {
                return PeriodDisplayStringLong;
            }
        }

        public DateTime PeriodDate
        {
            get { return m_PeriodDate; }
            set { m_PeriodDate = value; }
        }

        public long PeriodValue
        {
            get { return m_PeriodValue; }
            set { m_PeriodValue = value; }
        }

        /// <summary>
        /// Setting the type here leaves PeriodValue and both display strings unchanged.
        /// ChangePeriodType sets the type and recomputes them.
        /// </summary>
        public PeriodObjectType PeriodType
        {
            get { return m_PeriodObjectType; }
            set { m_PeriodObjectType = value; }
        }

        /// <summary>
        /// Only Monthly and Quarterly come from localized labels. Daily, Weekly and Annual are
        /// fixed English, which the setter takes too.
        /// </summary>
        public string PeriodTypeString
        {
            get 
            {
                switch (PeriodType)
                {
                    case PeriodObjectType.Daily:
                        return "Daily";
                    case PeriodObjectType.Weekly:
                        return "Weekly";
                    case PeriodObjectType.Monthly:
                        return Norlanor.CultureManager.GetString("LBL.Monthly");
                    case PeriodObjectType.Annual:
                        return "Annual";
                    default:
                        // This branch covers Quarterly and any value outside the enum.
                        // LBL.QuarterlyShort, passed back through the setter, matches none of the
                        // tests in GetPeriodTypeFromString and lands in its Quarterly default, so
                        // this getter and the setter round-trip.
                        return Norlanor.CultureManager.GetString("LBL.QuarterlyShort");
                }
            }
            set
            {
                // Only the type changes; the value and strings stay until ChangePeriodType or
                // SetPeriodDate runs.
                PeriodType = GetPeriodTypeFromString(value);
            }
        }

        public string PeriodTypeStringLong
        {
            get
            {
                switch (PeriodType)
                {
                    case PeriodObjectType.Daily:
                        return "Daily";
                    case PeriodObjectType.Weekly:
                        return "Weekly";
                    case PeriodObjectType.Monthly:
                        return Norlanor.CultureManager.GetString("LBL.Monthly");
                    case PeriodObjectType.Annual:
                        return "Annual";
                    default:
                        // Differs from PeriodTypeString only in the Quarterly label, which uses
                        // LBL.Quarterly instead of LBL.QuarterlyShort.
                        return Norlanor.CultureManager.GetString("LBL.Quarterly");
                }
            }
        }

        /// <summary>
        /// Compares exactly with the current culture's labels, and with the fixed names that
        /// PeriodTypeString gives for Daily, Weekly and Annual. Any string that matches none of
        /// them, including an empty one, gives Quarterly. A null argument throws.
        /// </summary>
        public PeriodObjectType GetPeriodTypeFromString(string periodType)
        {
            // The tests run in the order Daily, Weekly, Monthly, Annual, and the first match wins.
            // Monthly has no fixed English alternative, so the text Monthly becomes Monthly only
            // when the culture's LBL.Monthly equals it, and Quarterly otherwise.
            if (periodType.Equals(Norlanor.CultureManager.GetString("LBL.Daily")) || periodType == "Daily")
            {
                return PeriodObjectType.Daily;
            }
            else if (periodType.Equals(Norlanor.CultureManager.GetString("LBL.Weekly")) || periodType == "Weekly")
            {
                return PeriodObjectType.Weekly;
            }
            else if (periodType.Equals(Norlanor.CultureManager.GetString("LBL.Monthly")))
            {
                return PeriodObjectType.Monthly;
            }
            else if (periodType.Equals(Norlanor.CultureManager.GetString("LBL.Annual")) || periodType == "Annual")
            {
                return PeriodObjectType.Annual;
            }
            else
            {
                return PeriodObjectType.Quarterly;
            }
        }

        /// <summary>
        /// Keeps the current PeriodType and derives the value and strings from the new date. This
        /// switch repeats the one in the two-argument overload and in ChangePeriodType, so a change
        /// to any derivation must be made in all three.
        /// </summary>
        public void SetPeriodDate(DateTime newDate)
        {
            PeriodDate = newDate;
            switch (PeriodType)
            {
                case PeriodObjectType.Daily:
                    // Ticks keep the time of day, so two Daily periods on the same day at
                    // different times get different values and are not Equal.
                    PeriodValue = PeriodDate.Ticks;
                    PeriodDisplayStringLong = PeriodDate.ToString("MMM ddd d yyyy");
                    PeriodDisplayStringShort = PeriodDate.ToString("MMM ddd d yyyy");
                    break;
                case PeriodObjectType.Weekly:
                    System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.CurrentCulture;
                    System.Globalization.DateTimeFormatInfo formatInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                    // The week number comes from the current culture's calendar, week rule and
                    // first day of week, so the same date can get a different PeriodValue under
                    // another culture. The long string pairs that number with the date's calendar
                    // year, even for early January days counted in the previous year's last week.
                    int weekValue = ci.Calendar.GetWeekOfYear(PeriodDate,formatInfo.CalendarWeekRule,formatInfo.FirstDayOfWeek);
                    PeriodValue = weekValue;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString() + " Week: " + weekValue;
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                case PeriodObjectType.Monthly:
                    string monthString = null;
                 
                    monthString = PeriodDate.ToString("MMMM");
                    PeriodValue = PeriodDate.Month;
                    // The long form is the year, two spaces, then the full month name in the
                    // current culture. The short form is the month name alone.
                    PeriodDisplayStringLong = "" + String.Format("{0}  {1}", PeriodDate.Year.ToString(), monthString);
                    PeriodDisplayStringShort = PeriodDate.ToString("MMMM");
                    break;

                case PeriodObjectType.Annual:
                    PeriodValue = PeriodDate.Year;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString();
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                default:
                    // Months 1 to 3 give quarter 1, 4 to 6 give 2, and so on: month 8 gives 3,
                    // shown as the year, two spaces, Q-3. The 0 start value is never kept, because
                    // DateTime.Month is always 1 to 12.
                    int quarter = 0;
                    switch (newDate.Month)
                    {
                        case (1):
                        case (2):
                        case (3):
                            quarter = 1;
                            break;
                        case (4):
                        case (5):
                        case (6):
                            quarter = 2;
                            break;
                        case (7):
                        case (8):
                        case (9):
                            quarter = 3;
                            break;
                        case (10):
                        case (11):
                        case (12):
                            quarter = 4;
                            break;
                    }
                    PeriodValue = quarter;
                    PeriodDisplayStringLong = string.Format("{0}  Q-{1}", newDate.Year.ToString(), quarter.ToString());
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
            }
        }

        /// <summary>
        /// Stores both date and type before deriving, and every constructor ends here.
        /// </summary>
        public void SetPeriodDate(DateTime newDate, PeriodObjectType periodType)
        {
            PeriodDate = newDate;
            PeriodType = periodType;
            switch (periodType)
            {
                case PeriodObjectType.Daily:
                    PeriodValue = PeriodDate.Ticks;
                    PeriodDisplayStringLong = PeriodDate.ToString("MMM ddd d yyyy");
                    PeriodDisplayStringShort = PeriodDate.ToString("MMM ddd d yyyy");
                    break;
                case PeriodObjectType.Weekly:
                    System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.CurrentCulture;
                    System.Globalization.DateTimeFormatInfo formatInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                    int weekValue = ci.Calendar.GetWeekOfYear(PeriodDate, formatInfo.CalendarWeekRule, formatInfo.FirstDayOfWeek);
                    PeriodValue = weekValue;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString() + " Week: " + weekValue;
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                case PeriodObjectType.Monthly:
                    string monthString = null;

                    monthString = PeriodDate.ToString("MMMM");
                    PeriodValue = PeriodDate.Month;
                    PeriodDisplayStringLong = "" + String.Format("{0}  {1}", PeriodDate.Year.ToString(), monthString);
                    PeriodDisplayStringShort = PeriodDate.ToString("MMMM");
                    break;
                case PeriodObjectType.Annual:
                    PeriodValue = PeriodDate.Year;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString();
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                default:
                    //PeriodObjectType.Quarterly
                    int quarter = 0;
                    switch (newDate.Month)
                    {
                        case (1):
                        case (2):
                        case (3):
                            quarter = 1;
                            break;
                        case (4):
                        case (5):
                        case (6):
                            quarter = 2;
                            break;
                        case (7):
                        case (8):
                        case (9):
                            quarter = 3;
                            break;
                        case (10):
                        case (11):
                        case (12):
                            quarter = 4;
                            break;
                    }
                    PeriodValue = quarter;
                    PeriodDisplayStringLong = string.Format("{0}  Q-{1}", newDate.Year.ToString(), quarter.ToString());
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
            }
        }

        /// <summary>
        /// The stored PeriodDate is kept, so switching types is reversible. A Monthly object dated
        /// in August becomes Quarterly with value 3, and switching back gives 8 again.
        /// </summary>
        public void ChangePeriodType(PeriodObjectType periodType)
        {
            PeriodType = periodType;
            switch (periodType)
            {
                case PeriodObjectType.Daily:
                    PeriodValue = PeriodDate.Ticks;
                    PeriodDisplayStringLong = PeriodDate.ToString("MMM ddd d yyyy");
                    PeriodDisplayStringShort = PeriodDate.ToString("MMM ddd d yyyy");
                    break;
                case PeriodObjectType.Weekly:
                    System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.CurrentCulture;
                    System.Globalization.DateTimeFormatInfo formatInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                    int weekValue = ci.Calendar.GetWeekOfYear(PeriodDate, formatInfo.CalendarWeekRule, formatInfo.FirstDayOfWeek);
                    PeriodValue = weekValue;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString() + " Week: " + weekValue;
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                case PeriodObjectType.Monthly:
                    string monthString = null;

                    monthString = PeriodDate.ToString("MMMM");
                    PeriodValue = PeriodDate.Month;
                    PeriodDisplayStringLong = "" + String.Format("{0}  {1}", PeriodDate.Year.ToString(), monthString);
                    PeriodDisplayStringShort = PeriodDate.ToString("MMMM");
                    break;
                case PeriodObjectType.Annual:
                    PeriodValue = PeriodDate.Year;
                    PeriodDisplayStringLong = PeriodDate.Year.ToString();
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
                default:
                    //PeriodObjectType.Quarterly
                    int quarter = 0;
                    // Reads the stored PeriodDate, whereas the SetPeriodDate overloads read
                    // newDate, which equals PeriodDate there.
                    switch (PeriodDate.Month)
                    {
                        case (1):
                        case (2):
                        case (3):
                            quarter = 1;
                            break;
                        case (4):
                        case (5):
                        case (6):
                            quarter = 2;
                            break;
                        case (7):
                        case (8):
                        case (9):
                            quarter = 3;
                            break;
                        case (10):
                        case (11):
                        case (12):
                            quarter = 4;
                            break;
                    }
                    PeriodValue = quarter;
                    PeriodDisplayStringLong = string.Format("{0}  Q-{1}", PeriodDate.Year.ToString(), quarter.ToString());
                    PeriodDisplayStringShort = PeriodValue.ToString();
                    break;
            }
        }

        internal bool RequiresDatePicker()
        {
            // True for Daily, Weekly and Annual; false for Monthly and Quarterly.
            return (PeriodType == PeriodObjectType.Daily
                    || PeriodType == PeriodObjectType.Weekly
                    || PeriodType == PeriodObjectType.Annual);
        }

        /// <summary>
        /// Two objects are equal when their type and PeriodValue match; PeriodDate and the display
        /// strings are ignored. Weekly, Monthly and Quarterly values hold no year, so quarter 2 of
        /// two different years compares equal, while Daily compares full ticks. Null or a type with
        /// another name gives false.
        /// </summary>
        public override bool Equals(object target)
        {
            if (target == null || target.GetType().Name != "PeriodObject") return false;
            try
            {
                //check if periods are the same
                if (!PeriodType.Equals(((PeriodObject)target).PeriodType)) return false;

                //check period value
                if (!PeriodValue.Equals(((PeriodObject)target).PeriodValue)) return false;

                //if got this far they are the same
                return true;
            }
            catch(Exception ex)
            {
                // Any exception during the comparison is logged and reported as not equal.
                LoggingService.Log('E', "Error checking periodic object equal" + ex.Message);
                return false;
            }
        }
    }
}
