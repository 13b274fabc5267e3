/*
 * Holds rule definition rows in a typed DataTable and interprets them for pay calculation.
 * Instance methods select, copy and delete rows by edition through DataTable.Select filter
 * strings, and load rows from XML. Static methods read one row at a time: they parse AREA into
 * PeriodDefs and PARAMETERS or TIMEBANK_TARIFF into comma-separated TariffDefs, and build display
 * text and sort keys from them. CountOverlappingTime drives the time logic. It decides once per
 * date whether special-day or weekday rules apply, lets each matching rule claim time through
 * PeriodOverlaps, daysOverlap and GetPayPeriodTimes, and sums the claimed periods.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using System.Globalization;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data {

  /// <summary>
  /// Provides access to RULE_DEFS table data and to some rule definition resolving functionality.
  /// </summary>
  [System.ComponentModel.DesignerCategory("Code")]
  public class RuleDefs : DataTable {
    public const string TABLE_NAME = "RULE_DEFS";
    public const string RULE_DEF_ID_FIELD = "RULE_DEF_ID";
    public const string EDITION_ID_FIELD = "EDITION_ID";
    public const string TYPE_FIELD = "TYPE";
    public const string AREA_FIELD = "AREA";
    public const string SPECIAL_DAY_DATE_FIELD = "SPECIAL_DAY_DATE";
    public const string PARAMETERS_FIELD = "PARAMETERS";
    public const string TIMEBANK_TARIFF_FIELD = "TIMEBANK_TARIFF";
    public const string DESCRIPTION_FIELD = "DESCRIPTION";


    public RuleDefs() {
      buildTable();
    }

    private void buildTable() {
      TableName = TABLE_NAME;
      // RULE_DEF_ID is filled by auto-increment starting at 1, which is why copyAddRows and
      // LoadFromXml never set it; as the primary key it must stay unique.
      DataColumn idColumn = Columns.Add(RULE_DEF_ID_FIELD, typeof(int));
      idColumn.AllowDBNull = false;
      idColumn.AutoIncrement = true;
      idColumn.AutoIncrementSeed = 1;
      PrimaryKey = new DataColumn[] { idColumn };
      // Only EDITION_ID and TYPE are required; the other columns may hold DBNull, which
      // GetRuleText, GetTimeBankTariffs and the special-day lookups test for.
      Columns.Add(EDITION_ID_FIELD, typeof(int)).AllowDBNull = false;
      Columns.Add(TYPE_FIELD, typeof(string)).AllowDBNull = false;
      Columns.Add(AREA_FIELD, typeof(string));
      Columns.Add(SPECIAL_DAY_DATE_FIELD, typeof(DateTime));
      Columns.Add(PARAMETERS_FIELD, typeof(string));
      Columns.Add(TIMEBANK_TARIFF_FIELD, typeof(string));
      Columns.Add(DESCRIPTION_FIELD, typeof(string));
    }

    #region Public methods

    /// <summary>
    /// Rows are only marked by DataRow.Delete: rows added since the last AcceptChanges disappear at
    /// once, while the others stay with RowState Deleted until changes are accepted.
    /// </summary>
    public void DeleteEdition(int editionID) {
      DataRow[] rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
      foreach (DataRow row in rows) {
        row.Delete();
      }
    }

    /// <summary>
    /// The target edition is emptied first, so the copy replaces its rules rather than adding to
    /// them; the source rows are selected after that deletion.
    /// </summary>
    public void CopyEdition(int copyEditionID, int editionID) {
      deleteRows(editionID);
      DataRow[] rowsToCopy = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, copyEditionID));
      copyAddRows(rowsToCopy.GetEnumerator(), editionID);
    }

    private void deleteRows(int editionID) {
      DataRow[] rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
      foreach (DataRow row in rows) {
        row.Delete();
      }
    }

    /// <summary>
    /// Copies every column except RULE_DEF_ID, which the auto-increment assigns afresh, and
    /// EDITION_ID, which is set to the target edition; the source rows are left unchanged.
    /// </summary>
    private void copyAddRows(IEnumerator rowsToCopyEnum, int editionID) {
      while (rowsToCopyEnum.MoveNext()) {
        DataRow rowToCopy = (DataRow)rowsToCopyEnum.Current;
        DataRow newRow = NewRow();
        newRow[EDITION_ID_FIELD] = editionID;
        newRow[TYPE_FIELD] = rowToCopy[TYPE_FIELD];
        newRow[AREA_FIELD] = rowToCopy[AREA_FIELD];
        newRow[SPECIAL_DAY_DATE_FIELD] = rowToCopy[SPECIAL_DAY_DATE_FIELD];
        newRow[PARAMETERS_FIELD] = rowToCopy[PARAMETERS_FIELD];
        newRow[TIMEBANK_TARIFF_FIELD] = rowToCopy[TIMEBANK_TARIFF_FIELD];
        newRow[DESCRIPTION_FIELD] = rowToCopy[DESCRIPTION_FIELD];
        Rows.Add(newRow);
      }
    }

    public bool ContainsRuleDef(string ruleType, int editionID) {
      // ruleType is placed inside quotes in the filter, so it must match the stored TYPE text
      // exactly, such as a RuleTypes name.
      DataRow[] rows = Select(string.Format("{0} = {1} AND {2} = '{3}'", EDITION_ID_FIELD, editionID, TYPE_FIELD, ruleType));
      return rows.Length > 0;
    }

    public DataRow[] GetEditionRows(int editionID) {
      return Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
    }

    public DataRow[] GetEditionRows(int editionID, string ruleType) {
      return Select(string.Format("{0} = {1} AND {2} = '{3}'", EDITION_ID_FIELD, editionID, TYPE_FIELD, ruleType));
    }

    /// <summary>
    /// Converts the TYPE text to RuleTypes through DataHelper.ToEnum; GetPayPeriodType reads the
    /// same column as PayPeriodTypes instead.
    /// </summary>
    public static RuleTypes GetRuleType(DataRow rule) {
      return (RuleTypes)DataHelper.ToEnum(rule[TYPE_FIELD], typeof(RuleTypes), null);
    }


    /// <summary>
    /// Builds the display line "header (area) = parameters | tariff TB". The area part is left out
    /// when AREA is DBNull, and the time-bank part when TIMEBANK_TARIFF is DBNull. For example, a
    /// row of an unlisted type X with PARAMETERS 1.5, TIMEBANK_TARIFF 0.5 and no area gives "X =
    /// 1.5 | 0.5" followed by the translated TB text. X is replaced by its resource string when one
    /// exists.
    /// </summary>
    public static string GetRuleText(DataRow rule) {
      RuleTypes ruleType = GetRuleType(rule);
      string ruleHeader;
      if (ruleType == RuleTypes.WEEK) {
        ruleHeader = Resources.GetStringFormat("WeekRule", Resources.GetString("OT"));
      }
      else if (ruleType == RuleTypes.WEEK_UT) {
        ruleHeader = Resources.GetStringFormat("WeekRule", Resources.GetString("UT"));
      }
      else if (ruleType == RuleTypes.DAY) {
        ruleHeader = Resources.GetStringFormat("DayRule", Resources.GetString("OT"));
      }
      else {
        // Other types use the raw TYPE text as a resource key and keep it untranslated when the
        // lookup gives null or an empty string.
        ruleHeader = DataHelper.ToString(rule[TYPE_FIELD]);
        string translatedRuleHeader = Resources.GetString(ruleHeader);
        if (translatedRuleHeader != null && translatedRuleHeader.Length > 0)
          ruleHeader = translatedRuleHeader;
      }

      string timeBankTariffString;
      if (rule[TIMEBANK_TARIFF_FIELD] != DBNull.Value)
        timeBankTariffString = string.Format(" | {0} {1}", DataHelper.ToString(rule[TIMEBANK_TARIFF_FIELD]), CommonFunctions.Translate("TB"));
      else
        timeBankTariffString = string.Empty;

      if (rule[AREA_FIELD] != DBNull.Value) {
        string area = DataHelper.ToString(rule[AREA_FIELD]);
        if (rule[SPECIAL_DAY_DATE_FIELD] != DBNull.Value) {
          DateTime specialDayDate = DataHelper.ToDateTime(rule[SPECIAL_DAY_DATE_FIELD]);
          // Every capital S in the area text is replaced by the special-day date in the current
          // culture's short date format.
          area = area.Replace("S", specialDayDate.ToShortDateString());
        }
        return string.Format("{0} ({1}) = {2}{3}", ruleHeader, area, DataHelper.ToString(rule[PARAMETERS_FIELD]), timeBankTariffString);
      }
      else
        return string.Format("{0} = {1}{2}", ruleHeader, DataHelper.ToString(rule[PARAMETERS_FIELD]), timeBankTariffString);
    }

    /// <summary>
    /// Walks the rule's period defs in AREA order. For each def that applies to the date and yields
    /// a non-empty pay period, every time string is cut against that period. The overlapping pieces
    /// are collected in overlappingPeriodTSs, and timeStrings is replaced by what is left, so a
    /// later period def, and the caller's next rule, only sees time not yet claimed. Returns true
    /// when any overlap was found, and throws when AREA cannot be parsed.
    /// </summary>
    public static bool PeriodOverlaps(DataRow ruleDefRow, IList<string> planTimeStrings,
                                      DateTime date, bool hasSpecialDayRule, bool hasWeekDayRule,
                                      DataRow holidayRow,
                                      ref IList<string> timeStrings,
                                      out IList<string> overlappingPeriodTSs) {
      overlappingPeriodTSs = new List<String>();
      TimeSpan payPeriodStartTime, payPeriodEndTime;
      IList<string> newTimeStrings = new List<string>();
      IList<PeriodDef> periodDefs;
      TimeSpan holidayStartTime;
      if (GetPeriodDefs(ruleDefRow, out periodDefs)) {
        foreach (PeriodDef periodDef in periodDefs) {
          if (!daysOverlap(periodDef, date, hasSpecialDayRule, hasWeekDayRule, holidayRow, out holidayStartTime))
            continue;
          if (!GetPayPeriodTimes(periodDef, planTimeStrings, holidayStartTime, out payPeriodStartTime, out payPeriodEndTime))
            continue;
          string intersectTimeString, timeString;
          TimeSpan start, end, pause, intersectStart, intersectEnd;
          foreach (string timeStrng in timeStrings) {
            // A time string that SplitTimeString rejects is not added to newTimeStrings, so it is
            // absent from timeStrings after this period def.
            if (CommonFunctions.SplitTimeString(timeStrng, out timeString, out start, out end, out pause)) {
              // The intersectStart < intersectEnd test makes a zero-length intersection, where the
              // two periods only touch, count as no overlap.
              if (CommonFunctions.TimesIntersect(start, end, payPeriodStartTime, payPeriodEndTime,
                                                  out intersectStart, out intersectEnd)
                  && intersectStart < intersectEnd) {
                intersectTimeString = CommonFunctions.BuildTimeString(intersectStart, intersectEnd, TimeSpan.Zero);
                overlappingPeriodTSs.Add(intersectTimeString);
                // newTimeStrings is passed by ref so the cut result goes into the list built for
                // the next pass.
                CommonFunctions.CutOneTimeString(timeStrng, intersectTimeString, ref newTimeStrings);
              }
              else {
                newTimeStrings.Add(timeStrng);
              }
            }
          }
          // Swapping in a fresh list after each period def keeps the next def working only on
          // leftover time.
          timeStrings = newTimeStrings;
          newTimeStrings = new List<string>();
        }
        // If GetPeriodDefs yields no period defs, for instance for a null area text, the result is
        // false rather than an exception.
        return overlappingPeriodTSs.Count > 0;
      }
      throw new ApplicationException("Couldn't parse rules period definition");
    }

    /// <summary>
    /// Turns a period def into concrete start and end times for the day, and returns false when
    /// nothing is left. A holiday period starts no earlier than the holiday's start, while other
    /// periods end at the holiday start when that is after midnight. With a period of 06:00-22:00
    /// and a holiday from 14:00, a Holiday def gives 14:00-22:00 and a weekday def gives
    /// 06:00-14:00.
    /// </summary>
    private static bool GetPayPeriodTimes(PeriodDef periodDef, IList<String> planTimeStrings,
                                          TimeSpan holidayStartTime,
                                          out TimeSpan payPeriodStartTime, out TimeSpan payPeriodEndTime) {
      if (periodDef.Code == PeriodCodes.Holiday) {
        payPeriodStartTime = CommonFunctions.TimeSpanMax(holidayStartTime, periodDef.Start);
        payPeriodEndTime = periodDef.End;
      }
      else {
        payPeriodStartTime = periodDef.Start;
        if (holidayStartTime > TimeSpan.Zero)
          payPeriodEndTime = CommonFunctions.TimeSpanMin(holidayStartTime, periodDef.End);
        else
          payPeriodEndTime = periodDef.End;
      }
      if (payPeriodStartTime >= payPeriodEndTime)
        return false;
      // For relative periods, the def's times are offsets from the planned day, which is found as
      // the earliest plan start and the latest plan end. Without plan time there is nothing to
      // anchor to, so it returns false.
      if (periodDef.PayTimeType == PayTimeTypes.Relative) {
        if (planTimeStrings.Count == 0)
          return false;
        // Starting both bounds at the opposite extremes makes the first plan time string set both
        // of them.
        TimeSpan minTimeSpan = TimeSpan.MaxValue;
        TimeSpan maxTimeSpan = TimeSpan.MinValue;
        string timeString;
        TimeSpan start, end, pause;
        foreach (string timeStrng in planTimeStrings) {
          CommonFunctions.SplitValidTimeString(timeStrng, out timeString, out start, out end, out pause);
          if (minTimeSpan > start)
            minTimeSpan = start;
          if (maxTimeSpan < end)
            maxTimeSpan = end;
        }
        // A finite end is read as a length after the plan: a plan ending at 16:00 with an end of
        // 2:00 gives 16:00-18:00. Otherwise a non-zero start is a length before the plan, clamped
        // at midnight: a plan starting at 07:00 with a start of 1:00 gives 06:00-07:00. If the end
        // is MaxValue and the start is zero, the period stays as computed above.
        if (payPeriodEndTime != TimeSpan.MaxValue) {
          payPeriodStartTime = maxTimeSpan;
          payPeriodEndTime = maxTimeSpan + payPeriodEndTime;
        }
        else if (payPeriodStartTime != TimeSpan.Zero) {
          payPeriodStartTime = minTimeSpan - payPeriodStartTime;
          if (payPeriodStartTime < TimeSpan.Zero)
            payPeriodStartTime = TimeSpan.Zero;
          payPeriodEndTime = minTimeSpan;
        }
        return true;
      }
      else {
        // absolute pay period
        return true;   // payPeriodStartTime, payPeriodEndTime are already picked
      }
    }

    /// <summary>
    /// Passes PayPeriodTypes.Normal as the default value to ToEnum when reading TYPE.
    /// </summary>
    public static PayPeriodTypes GetPayPeriodType(DataRow ruleDefRow) {
      return (PayPeriodTypes)DataHelper.ToEnum(ruleDefRow[TYPE_FIELD],
                                               typeof(PayPeriodTypes), PayPeriodTypes.Normal);
    }

    public static PayTariffType GetFirstTariffType(DataRow ruleDefRow) {
      return GetTariffType(ruleDefRow, 0);
    }

    /// <summary>
    /// Picks the tariff def in effect at startHour (see findTariff) from PARAMETERS and returns its
    /// type; GetFirstTariffType asks for hour 0.
    /// </summary>
    public static PayTariffType GetTariffType(DataRow ruleDefRow, double startHour) {
      string paramsString = DataHelper.ToString(ruleDefRow[PARAMETERS_FIELD], string.Empty);
      IList<TariffDef> tariffDefs = splitTariffString(paramsString);
      TariffDef firstTariffDef = findTariff(tariffDefs, startHour);
      return firstTariffDef.GetTariffType();
    }

    public static string GetFirstSortedKey(DataRow ruleDefRow) {
      return GetSortedKey(ruleDefRow, 0);
    }

    /// <summary>
    /// Gives a string used for ordering rules. DAY, WEEK, WEEK_UT and COST_MOVE get fixed keys;
    /// other types get a key built from the pay period type, payment tariff and time-bank tariff at
    /// startHour. Compared as strings, 02_99998 sorts just before 02_99999, so DAY comes right
    /// before WEEK.
    /// </summary>
    public static string GetSortedKey(DataRow ruleDefRow, double startHour) {
      RuleTypes ruleType = GetRuleType(ruleDefRow);
      if (ruleType == RuleTypes.DAY) {
        return "02_99998";
      }
      else if (ruleType == RuleTypes.WEEK) {
        return "02_99999";
      }
      else if (ruleType == RuleTypes.WEEK_UT) {
        return "01_99999";
      }
      else if (ruleType == RuleTypes.COST_MOVE) {
        return "08_99999";
      }
      else {
        PayPeriodTypes payPeriodType = GetPayPeriodType(ruleDefRow);
        double tariff = GetTariff(ruleDefRow, startHour);
        double timeBankTariff = GetTimeBankTariff(ruleDefRow, startHour);
        return GetSortedKey(payPeriodType, tariff, timeBankTariff);
      }
    }

    public static string GetSortedKey(PayPeriodTypes type, double tariff, double timeBankTariff) {
      // Tariffs are scaled by 10000 and padded to five digits, so type 3 with tariff 1.5 and
      // time-bank tariff 0.5 gives 03_15000_05000.
      return string.Format("{0:00}_{1:00000}_{2:00000}", (int)type, tariff * 10000, timeBankTariff * 10000);
    }

    public static IList<TariffDef> GetTariffs(DataRow ruleDefRow) {
      string paramsString = DataHelper.ToString(ruleDefRow[PARAMETERS_FIELD], string.Empty);
      return splitTariffString(paramsString);
    }

    public static double GetFirstTariff(DataRow ruleDefRow) {
      return GetTariff(ruleDefRow, 0);
    }

    /// <summary>
    /// The value comes from CountTariff on the def in effect at startHour, or on a default
    /// TariffDef when none applies.
    /// </summary>
    public static double GetTariff(DataRow ruleDefRow, double startHour) {
      IList<TariffDef> tariffs = GetTariffs(ruleDefRow);
      TariffDef tariffDef = findTariff(tariffs, startHour);
      return tariffDef.CountTariff();
    }

    /// <summary>
    /// Tells if the rule has more
    /// </summary>
    /// <param name="ruleDefRow"></param>
    /// <param name="startHours"></param>
    /// <returns></returns>
    public static bool HasTimeDependentTariff(DataRow ruleDefRow, out IList<double> startHours) {
      // Collects the StartHour of each comma-separated entry in PARAMETERS, in the order written;
      // the bool only reports whether that list is non-empty.
      IList<TariffDef> tariffs = GetTariffs(ruleDefRow);
      startHours = new List<double>();
      if (tariffs != null) {
        foreach (TariffDef def in tariffs)
          startHours.Add(def.StartHour);
      }
      return (startHours.Count > 0);
    }

    /// <summary>
    /// The TIMEBANK_TARIFF column wins when set. Otherwise, UT and OT rules whose PARAMETERS
    /// contain a percent sign reuse their payment tariffs as time-bank tariffs. Any other case
    /// returns null, which findTariff turns into a default TariffDef, so GetTimeBankTariff still
    /// returns a value.
    /// </summary>
    public static IList<TariffDef> GetTimeBankTariffs(DataRow ruleDefRow) {
      string paramsString;
      if (ruleDefRow[TIMEBANK_TARIFF_FIELD] != DBNull.Value) {
        paramsString = DataHelper.ToString(ruleDefRow[TIMEBANK_TARIFF_FIELD]);
        return splitTariffString(paramsString);
      }
      else {
        RuleTypes ruleType = GetRuleType(ruleDefRow);
        if (ruleType == RuleTypes.UT || ruleType == RuleTypes.OT) {
          paramsString = DataHelper.ToString(ruleDefRow[PARAMETERS_FIELD], string.Empty);
          if (paramsString.Contains("%"))
            return GetTariffs(ruleDefRow);
        }
        return null;
      }
    }

    public static double GetFirstTimeBankTariff(DataRow ruleDefRow) {
      return GetTimeBankTariff(ruleDefRow, 0);
    }

    public static double GetTimeBankTariff(DataRow ruleDefRow, double startHour) {
      IList<TariffDef> tariffs = GetTimeBankTariffs(ruleDefRow);
      TariffDef tariffDef = findTariff(tariffs, startHour);
      return tariffDef.CountTariff();
    }


    /// <summary>
    /// Finds the tariff in effect at startHour: an exact StartHour match, or else the last entry
    /// starting before it. The loop stops at the first entry that starts later, so the result
    /// relies on entries being listed by ascending StartHour. With start hours 0, 6 and 18, hour 8
    /// picks the 6 entry and hour 20 picks the 18 entry. If the first entry starts after startHour,
    /// or the list is null or empty, a new default TariffDef is returned.
    /// </summary>
    private static TariffDef findTariff(IList<TariffDef> tariffs, double startHour) {
      if (tariffs != null) {
        TariffDef prevDef = null;
        foreach (TariffDef tariffDef in tariffs) {
          if (tariffDef.StartHour == startHour)
            return tariffDef;
          else if (tariffDef.StartHour > startHour) {
            if (prevDef != null)
              return prevDef;
            else
              return new TariffDef();
          }
          else
            prevDef = tariffDef;
        }
        if (prevDef != null)
          return prevDef;
        return new TariffDef();
      }
      else
        return new TariffDef();
    }

    /// <summary>
    /// Splits on commas and adds one TariffDef per piece whatever TryParse returns, so even an
    /// empty string produces a one-element list.
    /// </summary>
    private static IList<TariffDef> splitTariffString(string timeBankTariffString) {
      IList<TariffDef> tariffs = new List<TariffDef>();
      string[] tariffStrings = timeBankTariffString.Split(',');
      foreach (String tariffString in tariffStrings) {
        TariffDef tariffDef;
        TariffDef.TryParse(tariffString, false, out tariffDef);
        tariffs.Add(tariffDef);
      }
      return tariffs;
    }

    /// <summary>
    /// Decides whether a period def applies on date, and reports the holiday start through
    /// holidayStartTime, which stays zero without a holiday row. When a special-day rule exists for
    /// the date, only SpecialDay defs for exactly that date apply. Otherwise a Holiday def applies
    /// on any holiday. Weekday defs apply only on normal days or when the holiday starts after
    /// midnight, so that GetPayPeriodTimes can cut them at the holiday start.
    /// </summary>
    private static bool daysOverlap(PeriodDef periodDef, DateTime date,
                                    bool hasSpecialDayRule, bool hasWeekDayRule, 
                                    DataRow holidayRow, out TimeSpan holidayStartTime) {
      holidayStartTime = TimeSpan.Zero;
      // The comparisons below treat 1 as Monday through 7 as Sunday.
      int weekDay = CommonFunctions.GetDayOfWeekInt(date);
      bool holidayRowExists = holidayRow != null;
      if (holidayRowExists) {
        // A holiday with no FROM_TIME reads as zero, meaning the whole day is a holiday and no
        // weekday def applies.
        holidayStartTime = DataHelper.ToTime(holidayRow["FROM_TIME"], TimeSpan.Zero);
      }
      if (hasSpecialDayRule) {
        if (periodDef.Code == PeriodCodes.SpecialDay && periodDef.SpecialDayDate == date)
          return true;
        else
          return false;
      }
      else {
        if (periodDef.Code == PeriodCodes.Holiday) {
          if (holidayRowExists)
            return true;
        }
        if (!holidayRowExists || holidayStartTime > TimeSpan.Zero) {
          // WorkDay covers Monday to Friday only when no rule of this type names the date's
          // weekday itself, so a specific weekday def takes precedence over it.
          if (periodDef.Code == PeriodCodes.Monday && weekDay == 1)
            return true;
          else if (periodDef.Code == PeriodCodes.Tuesday && weekDay == 2)
            return true;
          else if (periodDef.Code == PeriodCodes.Wednesday && weekDay == 3)
            return true;
          else if (periodDef.Code == PeriodCodes.Thursday && weekDay == 4)
            return true;
          else if (periodDef.Code == PeriodCodes.Friday && weekDay == 5)
            return true;
          else if (periodDef.Code == PeriodCodes.Saturday && weekDay == 6)
            return true;
          else if (periodDef.Code == PeriodCodes.Sunday && weekDay == 7)
            return true;
          else if (!hasWeekDayRule && periodDef.Code == PeriodCodes.WorkDay && weekDay < 6)
            return true;
        }
        return false;
      }
    }

    /// <summary>
    /// Parses the comma-separated AREA into period defs, passing SPECIAL_DAY_DATE to each, or
    /// DateTime.MinValue when it is null. Parsing stops at the first bad piece and returns false;
    /// periodDefs then holds only the pieces before it. A null area text gives an empty list and
    /// true.
    /// </summary>
    public static bool GetPeriodDefs(DataRow ruleDefRow, out IList<PeriodDef> periodDefs) {
      string areaStr = DataHelper.ToString(ruleDefRow[AREA_FIELD]);
      DateTime specialDayDate = DataHelper.ToDateTime(ruleDefRow[SPECIAL_DAY_DATE_FIELD], DateTime.MinValue);
      periodDefs = new List<PeriodDef>();
      bool error = false;
      if (areaStr != null) {
        string[] periodDefStrings = areaStr.Split(',');
        PeriodDef periodDef;
        foreach (string periodDefString in periodDefStrings) {
          if (!PeriodDef.TryParse(periodDefString, specialDayDate, out periodDef)) {
            error = true;
            break;
          }
          periodDefs.Add(periodDef);
        }
      }
      return !error;
    }

    public static string GetFirstPayPeriodName(DataRow ruleDefRow) {
      return GetPayPeriodName(ruleDefRow, 0);
    }

    /// <summary>
    /// Builds the label "TYPE (payment | time-bank TB)" when TIMEBANK_TARIFF text is present. It
    /// builds "TYPE (payment)" when only a positive payment tariff applies at startHour, and
    /// returns the bare TYPE text otherwise.
    /// </summary>
    public static string GetPayPeriodName(DataRow ruleDefRow, double startHour) {
      string payPeriodType = DataHelper.ToString(ruleDefRow[TYPE_FIELD]);
      string timeBankTariffParam = DataHelper.ToString(ruleDefRow[TIMEBANK_TARIFF_FIELD]);
      IList<TariffDef> tariffDefs = GetTariffs(ruleDefRow);
      TariffDef paymentTariffDef = findTariff(tariffDefs, startHour);
      if (timeBankTariffParam != null) {
        IList<TariffDef> timebankTariffDefs = GetTimeBankTariffs(ruleDefRow);
        TariffDef timebankTariffDef = findTariff(timebankTariffDefs, startHour);
        return string.Format("{0} ({1} | {2} {3})", payPeriodType,
                                                    paymentTariffDef.GetTariffString(),
                                                    timebankTariffDef.GetTariffString(),
                                                    CommonFunctions.Translate("TB"));
      }
      else if (paymentTariffDef.Tariff > 0) {
        return string.Format("{0} ({1})", payPeriodType,
                                          paymentTariffDef.GetTariffString());
      }
      else
        return payPeriodType.ToString();
    }


    /// <summary>
    /// Reads only the first DAY row of the edition. The first character of PARAMETERS is skipped
    /// and the rest is parsed with invariant culture, so a value whose remainder is 7.5 yields 7.5
    /// day hours. A value of one character or less, or an unparsable remainder, returns false with
    /// 0.
    /// </summary>
    public bool HasDayRule(int editionID, out double dayHours) {
      DataRow[] dayRuleRows = GetEditionRows(editionID, RuleTypes.DAY.ToString());
      if (dayRuleRows.Length > 0) {
        string paramStr = DataHelper.ToString(dayRuleRows[0][PARAMETERS_FIELD]);
        if (paramStr != null && paramStr.Length > 1) {
          return double.TryParse(paramStr.Substring(1), NumberStyles.Any,
                                 NumberFormatInfo.InvariantInfo, out dayHours);
        }
        else {
          dayHours = 0;
          return false;
        }
      }
      else {
        dayHours = 0;
        return false;
      }
    }

    /// <summary>
    /// Uses the first WEEK_UT or WEEK row of the edition and parses its hours the same way as
    /// HasDayRule. AREA may hold a bool for payExcess and, only when that bool parses, a number for
    /// payExcessAfter. "true,40" gives true and 40, while anything unparsable leaves false and 0.
    /// </summary>
    public bool HasWeekRule(int editionID, bool utWeekRule, out WeekRule weekRule) {
      DataRow[] weekRuleRows = GetEditionRows(editionID, utWeekRule ? RuleTypes.WEEK_UT.ToString()
                                                                    : RuleTypes.WEEK.ToString());
      if (weekRuleRows.Length > 0) {
        DataRow weekRuleRow = weekRuleRows[0];
        string paramStr = DataHelper.ToString(weekRuleRow[PARAMETERS_FIELD]);
        double hours;
        if (paramStr != null && paramStr.Length > 1 &&
            double.TryParse(paramStr.Substring(1), NumberStyles.Any, NumberFormatInfo.InvariantInfo, out hours)) {
          string areaStr = DataHelper.ToString(weekRuleRow[AREA_FIELD], string.Empty);
          string[] areaFields = areaStr.Split(',');
          bool payExcess = false;
          double payExcessAfter = 0;
          if (areaFields.Length > 0 && bool.TryParse(areaFields[0], out payExcess)
              && areaFields.Length > 1)
            double.TryParse(areaFields[1], NumberStyles.Any, NumberFormatInfo.InvariantInfo, out payExcessAfter);
          weekRule = new WeekRule(hours, payExcess, payExcessAfter);
          return true;
        }
        else {
          weekRule = new WeekRule();
          return false;
        }
      }
      else {
        weekRule = new WeekRule();
        return false;
      }
    }

    #endregion // Public methods

    /// <summary>
    /// Rewrites the EDITION_ID values of this table through DataHelper.ReplaceIDs, using the given
    /// table of IDs.
    /// </summary>
    public void UpdateRuleSetEditionIDs(Hashtable newRuleSetEditionTable) {
      DataHelper.ReplaceIDs(this, newRuleSetEditionTable, EDITION_ID_FIELD);
    }

    /// <summary>
    /// True when any rule of ruleType has a SPECIAL_DAY_DATE equal to date. DateTime equality
    /// includes the time of day, and a null date reads as DateTime.MinValue, so it never matches a
    /// real date.
    /// </summary>
    public static bool HasSpecialDayRule(DataRow[] ruleDefRows, DateTime date, RuleTypes ruleType) {
      if (ruleDefRows != null) {
        foreach (DataRow ruleDefRow in ruleDefRows) {
          RuleTypes type = GetRuleType(ruleDefRow);
          if (type == ruleType) {
            DateTime specialDayDate = DataHelper.ToDateTime(ruleDefRow[SPECIAL_DAY_DATE_FIELD], DateTime.MinValue);
            if (specialDayDate == date) {
              return true;
            }
          }
        }
      }
      return false;
    }

    /// <summary>
    /// Compares the numeric PeriodCodes value with the 1-7 day number, so it depends on the weekday
    /// codes having those values; rules whose AREA fails to parse are skipped.
    /// </summary>
    public static bool HasWeekDayRule(DataRow[] ruleDefRows, DateTime date, RuleTypes ruleType) {
      if (ruleDefRows != null) {
        int weekDay = CommonFunctions.GetDayOfWeekInt(date);
        foreach (DataRow ruleDefRow in ruleDefRows) {
          RuleTypes type = GetRuleType(ruleDefRow);
          IList<PeriodDef> periodDefs;
          if (type == ruleType && GetPeriodDefs(ruleDefRow, out periodDefs)) {
            foreach (PeriodDef periodDef in periodDefs) {
              if ((int)periodDef.Code == weekDay) {
                return true;
              }
            }
          }
        }
      }
      return false;
    }

    /// <summary>
    /// Returns a new array of the rows of ruleType in input order; a null input or no match gives
    /// an empty array.
    /// </summary>
    public static DataRow[] FindRules(DataRow[] ruleDefRows, RuleTypes ruleType) {
      IList<DataRow> ruleDefRowList = new List<DataRow>();
      if (ruleDefRows != null) {
        foreach (DataRow ruleDefRow in ruleDefRows) {
          RuleTypes type = GetRuleType(ruleDefRow);
          if (type == ruleType) {
            ruleDefRowList.Add(ruleDefRow);
          }
        }
      }
      DataRow[] resultRuleDefRows = new DataRow[ruleDefRowList.Count];
      ruleDefRowList.CopyTo(resultRuleDefRows, 0);
      return resultRuleDefRows;
    }


    /// <summary>
    /// Writes TYPE, AREA, SPECIAL_DAY_DATE, PARAMETERS, TIMEBANK_TARIFF and DESCRIPTION but not the
    /// ID or edition, so LoadFromXml can insert the element into any edition with a fresh ID.
    /// </summary>
    public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter) {
      // write the row as an XML element
      xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
      DataHelper.WriteXmlString(row, TYPE_FIELD, ref xmlWriter);
      DataHelper.WriteXmlString(row, AREA_FIELD, ref xmlWriter);
      DataHelper.WriteXmlDate(row, SPECIAL_DAY_DATE_FIELD, ref xmlWriter);
      DataHelper.WriteXmlString(row, PARAMETERS_FIELD, ref xmlWriter);
      DataHelper.WriteXmlString(row, TIMEBANK_TARIFF_FIELD, ref xmlWriter);
      DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
      xmlWriter.WriteEndElement();
    }

    // Takes an Xml node and inserts it into a row
    //
    public void LoadFromXml(XmlNode node, int editionID) {
      // The new row gets its RULE_DEF_ID from the auto-increment, and the fields read here match
      // those EncodeAsXml writes.
      DataRow row = NewRow();
      row[EDITION_ID_FIELD] = editionID;
      DataHelper.ReadXmlString(node, TYPE_FIELD, ref row);
      DataHelper.ReadXmlString(node, AREA_FIELD, ref row);
      DataHelper.ReadXmlDate(node, SPECIAL_DAY_DATE_FIELD, ref row);
      DataHelper.ReadXmlString(node, PARAMETERS_FIELD, ref row);
      DataHelper.ReadXmlString(node, TIMEBANK_TARIFF_FIELD, ref row);
      DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);
      Rows.Add(row);
    }


    /// <summary>
    /// Sums the time in timeStrings that rules of ruleType claim on date. The special-day and
    /// weekday checks are made once for all rows. Each matching rule then takes its overlap from
    /// the time still unclaimed, because PeriodOverlaps replaces the local timeStrings; the
    /// caller's variable is not replaced. Overlaps from all rules are joined into one TimeStringCol
    /// and its Length is returned, or zero when nothing overlaps.
    /// </summary>
    public static TimeSpan CountOverlappingTime(DataRow[] ruleDefRows, DateTime date, IList<string> planTimeStrings, 
                                                IList<String> timeStrings, DataRow holidayRow, RuleTypes ruleType) {
      TimeStringCol overlappingPeriods = null;
      if (ruleDefRows != null) {
        bool hasSpecialDayRule = HasSpecialDayRule(ruleDefRows, date, ruleType);
        bool hasWeekDayRule = HasWeekDayRule(ruleDefRows, date, ruleType);
        IList<String> overlappingPeriodTSs;
        foreach (DataRow ruleDefRow in ruleDefRows) {
          RuleTypes type = GetRuleType(ruleDefRow);
          if (type == ruleType && PeriodOverlaps(ruleDefRow, planTimeStrings, date,
                                               hasSpecialDayRule, hasWeekDayRule, holidayRow,
                                               ref timeStrings, out overlappingPeriodTSs)) {
            if (overlappingPeriods == null)
              overlappingPeriods = TimeStringCol.FromTimeStringList(overlappingPeriodTSs);
            else {
              overlappingPeriods = overlappingPeriods.Join(overlappingPeriodTSs);
            }
          }
        }
      }
      if (overlappingPeriods != null)
        return overlappingPeriods.Length;
      else
        return TimeSpan.Zero;
    }

  }

}
