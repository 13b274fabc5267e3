/*
 * Keeps validation rule definitions grouped by rule-set edition. Each row has an auto-incrementing
 * RULE_DEF_ID, a required EDITION_ID, a required TYPE naming a ValidRuleTypes member, an optional
 * AREA and a PARAMETERS text. Instance methods select, delete, copy and remap the rows of one
 * edition. Static helpers turn a row into display text or XML and decode PARAMETERS, either as one
 * invariant-culture number or as weekly hours written 'hours+flex'. Day-maximum rules keep in AREA
 * a comma-separated list of single-character period codes, which FindCurrentDayMaxRule matches
 * against a weekday, falling back to a rule without an area.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
    public class ValidRuleDefs : DataTable
    {
        public const string TABLE_NAME = "VALID_RULE_DEFS";
        public const string RULE_DEF_ID_FIELD = "RULE_DEF_ID";
        public const string EDITION_ID_FIELD = "EDITION_ID";
        public const string TYPE_FIELD = "TYPE";
        public const string AREA_FIELD = "AREA";
        public const string PARAMETERS_FIELD = "PARAMETERS";
        public const string DESCRIPTION_FIELD = "DESCRIPTION";

        public ValidRuleDefs()
        {
            buildTable();
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn idColumn = Columns.Add(RULE_DEF_ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };

            Columns.Add(EDITION_ID_FIELD, typeof(int)).AllowDBNull = false;
            Columns.Add(TYPE_FIELD, typeof(string)).AllowDBNull = false;
            Columns.Add(AREA_FIELD, typeof(string));
            Columns.Add(PARAMETERS_FIELD, typeof(string));
            Columns.Add(DESCRIPTION_FIELD, typeof(string));
        }

        /// <summary>
        /// Delete marks accepted rows as Deleted and removes rows that were only added, so either
        /// way the edition disappears from later Select results.
        /// </summary>
        public void DeleteEdition(int editionID)
        {
            DataRow[] editionRows = this.Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));

            foreach (DataRow editionRow in editionRows)
            {
                editionRow.Delete();
            }
        }

        /// <summary>
        /// Replaces the rows of editionID with copies of copyEditionID's rows, and each copy gets a
        /// new RULE_DEF_ID. The target is cleared first, so passing the same ID twice leaves the
        /// edition empty, because Select skips the rows just deleted.
        /// </summary>
        public void CopyEdition(int copyEditionID, int editionID)
        {
            DataRow[] editionRows = this.Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));

            foreach (DataRow editionRow in editionRows)
            {
                editionRow.Delete();
            }

            DataRow[] copyEditionRows = this.Select(string.Format("{0} = {1}", EDITION_ID_FIELD, copyEditionID));

            foreach (DataRow copyEditionRow in copyEditionRows)
            {
                DataRow row = this.NewRow();

                row[EDITION_ID_FIELD] = editionID;
                row[TYPE_FIELD] = copyEditionRow[TYPE_FIELD];
                row[AREA_FIELD] = copyEditionRow[AREA_FIELD];
                row[PARAMETERS_FIELD] = copyEditionRow[PARAMETERS_FIELD];
                row[DESCRIPTION_FIELD] = copyEditionRow[DESCRIPTION_FIELD];

                this.Rows.Add(row);
            }
        }

        public bool ContainsRuleDef(string ruleType, int editionID)
        {
            // ruleType is placed inside single quotes in the filter, e.g. EDITION_ID = 4 AND TYPE
            // = 'DAY_MAX'.
            DataRow[] setRows = this.Select(string.Format("{0} = {1} AND {2} = '{3}'",
                EDITION_ID_FIELD, editionID, TYPE_FIELD, ruleType));

            return (setRows.Length > 0);
        }

        public DataRow[] GetEditionRows(int editionID)
        {
            return this.Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
        }

        public DataRow[] GetEditionRows(int editionID, string ruleType)
        {
            return this.Select(string.Format("{0} = {1} AND {2} = '{3}'",
                EDITION_ID_FIELD, editionID, TYPE_FIELD, ruleType));
        }

        public static ValidRuleTypes GetRuleType(DataRow rule)
        {
            return (ValidRuleTypes)DataHelper.ToEnum( rule[TYPE_FIELD], typeof(ValidRuleTypes), null );
        }

        public static string GetSortedKey(DataRow ruleDefRow)
        {
            ValidRuleTypes ruleType = GetRuleType(ruleDefRow);

            // The key is the enum's numeric value as text, so it sorts as a string: a value of 10
            // gives '10', which orders before '2'.
            return ((int)ruleType).ToString();
        }


        public static string GetRuleText( DataRow rule )
        {
            ValidRuleTypes ruleType = GetRuleType( rule );

            // The raw TYPE text doubles as the resource key. When Resources has no non-empty entry
            // for it, the raw text is shown.
            string ruleTypeName = DataHelper.ToString( rule[TYPE_FIELD] );

            // get local name of rule
            string ruleName = Resources.GetString( ruleTypeName );

            if ( ruleName != null && ruleName.Length > 0 )
            {
                ruleTypeName = ruleName;
            }

            if ( rule[AREA_FIELD] != DBNull.Value )
            {
                // With an area the text reads e.g. 'DAY_MAX (A) = 8', otherwise 'DAY_MAX = 8',
                // using the localised name when one exists.
                return string.Format( "{0} ({1}) = {2}", ruleTypeName, 
                    DataHelper.ToString( rule[AREA_FIELD] ),
                    DataHelper.ToString( rule[PARAMETERS_FIELD] ) );
            }
            else
            {
                return string.Format( "{0} = {1}", ruleTypeName, 
                    DataHelper.ToString( rule[PARAMETERS_FIELD] ) );
            }
        }

        public void UpdateRuleSetEditionIDs( Hashtable newRuleSetEditionTable )
        {
            DataHelper.ReplaceIDs( this, newRuleSetEditionTable, EDITION_ID_FIELD );
        }

        public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
        {
            // RULE_DEF_ID and EDITION_ID are not written. LoadFromXml gets the edition from its
            // caller, and NewRow issues a fresh ID.
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            DataHelper.WriteXmlString(row, TYPE_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, AREA_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, PARAMETERS_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

            xmlWriter.WriteEndElement();
        }

        public void LoadFromXml(XmlNode node, int editionID)
        {
            DataRow row = this.NewRow();

            row[EDITION_ID_FIELD] = editionID;

            DataHelper.ReadXmlString(node, TYPE_FIELD, ref row);
            DataHelper.ReadXmlString(node, AREA_FIELD, ref row);
            DataHelper.ReadXmlString(node, PARAMETERS_FIELD, ref row);
            DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);

            // TYPE rejects nulls, so a node that leaves TYPE unset makes Rows.Add throw.
            this.Rows.Add(row);
        }

        public static double GetParameterValue(DataRow rule)
        {
            // Invariant culture means the text must use '.' as the decimal separator, e.g. '7.5',
            // whatever the machine's locale. Non-numeric text throws FormatException.
            return double.Parse(DataHelper.ToString(rule[PARAMETERS_FIELD]), NumberFormatInfo.InvariantInfo);
        }

        /// <summary>
        /// Numeric form of the overload below: '37.5+2' gives 37.5 and 2, and '40' gives 40 and 0
        /// flex. A DBNull PARAMETERS returns false with both values 0. An empty or non-numeric
        /// hours part throws FormatException.
        /// </summary>
        public static bool GetWeekMaxHours(DataRow rule, out double weekHours, out double weekHoursFlex)
        {
            string weekHoursText, weekFlexHoursText;
            bool found = GetWeekMaxHours(rule, out weekHoursText, out weekFlexHoursText);

            if (found)
            {
                weekHours = double.Parse(weekHoursText, NumberFormatInfo.InvariantInfo);

                if( weekFlexHoursText != null && weekFlexHoursText.Length > 0)
                {
                    weekHoursFlex = double.Parse(weekFlexHoursText, NumberFormatInfo.InvariantInfo);
                }
                else
                {
                    weekHoursFlex = 0;
                }

                return true;
            }
            else
            {
                weekHours = 0;
                weekHoursFlex = 0;
                return false;
            }
        }

        public static bool GetWeekMaxHours(DataRow rule, out string weekHours, out string weekHoursFlex)
        {
            weekHours = string.Empty;
            weekHoursFlex = string.Empty;

            if (rule[PARAMETERS_FIELD] != DBNull.Value)
            {
                string ruleParam = DataHelper.ToString(rule[PARAMETERS_FIELD]);
                // Text after a second '+' is ignored, so '40+2+1' yields '40' and '2'. Without a
                // '+' the whole text is the hours and flex stays empty.
                string[] parts = ruleParam.Split(new char[] { '+' });
                if (parts != null)
                {
                    weekHours = parts[0];

                    if (parts.Length > 1)
                    {
                        weekHoursFlex = parts[1];
                    }
                }
            
                return true;
            }
            else
            {
                return false;
            }
        }

        public static void UpdateWeekMaxHours(ref DataRow rule, string weekMaxHours, string weekMaxHoursFlex)
        {
            // Any '+' in the inputs is removed, so the stored text splits back into exactly these
            // two parts. For example, '40' and '2' store '40+2', while '40' and '' store '40'.
            // Both arguments must be non-null.
            weekMaxHours = weekMaxHours.Replace("+", string.Empty);
            weekMaxHoursFlex = weekMaxHoursFlex.Replace("+", string.Empty);
            if (weekMaxHoursFlex.Length > 0)
            {
                rule[PARAMETERS_FIELD] = string.Format("{0}+{1}", weekMaxHours, weekMaxHoursFlex);
            }
            else
            {
                rule[PARAMETERS_FIELD] = weekMaxHours;
            }

        }

        public bool FindRow(int ruleEditionID, ValidRuleTypes validRuleType, out DataRow ruleRow)
        {
            // ValidRuleTypes.ToString gives the member name, which is the same text stored in
            // TYPE. Only the first matching row is returned.
            DataRow[] rules = GetEditionRows(ruleEditionID, validRuleType.ToString());
            
            if (rules.Length > 0)
            {
                ruleRow = rules[0];
                return true;
            }
            else
            {
                ruleRow = null;
                return false;
            }
        }

        /// <summary>
        /// A DAY_MAX rule whose AREA covers dayOfWeek wins at once, in Select order, and reports
        /// the matched period code. Otherwise the last rule whose AREA text comes back null is
        /// returned with periodCode None. If there is neither, the method returns false.
        /// </summary>
        public bool FindCurrentDayMaxRule(int ruleEditionID, DayOfWeek dayOfWeek, out DataRow ruleRow, out PeriodCodes periodCode)
        {
            DataRow[] rules = GetEditionRows(ruleEditionID, ValidRuleTypes.DAY_MAX.ToString());
            periodCode = PeriodCodes.None;

            if (rules.Length > 0)
            {
                DataRow specRuleRow = null;

                foreach (DataRow rule in rules)
                {
                    string area = DataHelper.ToString(rule[AREA_FIELD]);

                    // A rule without an area is only remembered, so it becomes the result when no
                    // area-specific rule matches.
                    if (area == null)
                    {
                        specRuleRow = rule;
                    }
                    else
                    {
                        if (areaCountsForDayOfWeek(area, dayOfWeek, out periodCode))
                        {
                            ruleRow = rule;
                            return true;
                        }
                    }
                }

                if (specRuleRow != null)
                {
                    ruleRow = specRuleRow;
                    return true;
                }
                else
                {
                    ruleRow = null;
                    return false;
                }
            }
            else
            {
                ruleRow = null;
                return false;
            }
        }

        /// <summary>
        /// An area that fails to parse never matches, even if some of its codes would. WorkDay
        /// matches Monday to Friday. Any other code matches when its char value equals the first
        /// character of the number CommonFunctions.GetDayOfWeekInt returns for the day.
        /// </summary>
        private bool areaCountsForDayOfWeek(string areaString, DayOfWeek dayOfWeek, out PeriodCodes foundPeriodCode)
        {
            IList<PeriodCodes> periodCodes;
            if (ParseDayMaxRuleAreaString(areaString, out periodCodes))
            {
                foreach (PeriodCodes periodCode in periodCodes)
                {
                    // get week day
                    int weekDay = CommonFunctions.GetDayOfWeekInt(dayOfWeek);

                    // work day
                    if( (periodCode == PeriodCodes.WorkDay && dayOfWeek != DayOfWeek.Saturday && dayOfWeek != DayOfWeek.Sunday)
                        ||
                        // day (comparing '1;2;3;4;5;6;7' == '1; 2; 3; 4; 5; 6; 7' - during week)
                        (char)periodCode == weekDay.ToString()[0])
                    {
                        foundPeriodCode = periodCode;
                        return true;
                    }
                }
            }

            // Also reached when the list parsed but no code fitted, so the out value is always
            // set.
            foundPeriodCode = PeriodCodes.None;
            return false;
        }

        /// <summary>
        /// Splits on commas and stops at the first entry that is not a single known code, or is
        /// SpecialDay or Holiday, returning false; periodCodes then holds only the codes before
        /// that entry. Surrounding spaces are trimmed, while an entry of two characters or an empty
        /// one, as from a trailing comma, fails.
        /// </summary>
        public static bool ParseDayMaxRuleAreaString(    string areaString, out IList<PeriodCodes> periodCodes)
        {
            string[] periodCodeStrings = areaString.Split(new char[]{','});
            periodCodes = new List<PeriodCodes>();

            bool hadErrors = false;
            PeriodCodes periodCode;

            foreach (string periodCodeString in periodCodeStrings)
            {
                if (!parsePeriodCode(periodCodeString, out periodCode))
                {
                    hadErrors = true;
                    break;
                }             

                // special days and holidays are not allowed in this rule
                if (periodCode == PeriodCodes.SpecialDay || periodCode == PeriodCodes.Holiday)
                {
                    hadErrors = true;
                    break;
                }

                periodCodes.Add(periodCode);
            }

            return !hadErrors;
        }

        private static bool parsePeriodCode(string periodString, out PeriodCodes periodCode)
        {
            // trim spaces
            periodString = periodString.Trim();

            // single character - get period code
            if (periodString.Length == 1)
            {
                // PeriodCodes.None is the fallback handed to DataHelper.ToEnum, and a None result
                // counts as failure below, so None itself is never accepted.
                periodCode = (PeriodCodes)DataHelper.ToEnum(periodString.Trim(), typeof(PeriodCodes), PeriodCodes.None);
            }
            else
            {
                // only period codes are allowed
                periodCode = PeriodCodes.None;
            }

            return (periodCode != PeriodCodes.None);
        }
    }
}
