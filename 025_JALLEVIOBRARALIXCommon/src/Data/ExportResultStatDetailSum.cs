/*
 * Holds summary rows of hours and pay per date, department and account, and turns coded account
 * descriptions into readable text. TranslateAccountDesc() fills ACCOUNT_DESC_TRANSLATED on every
 * row by passing ACCOUNT_DESC to the static TranslateAccountDesc. That method maps known prefixes
 * to words looked up in Resources and keeps the rest of the code. FindDateRows selects the rows of
 * a single day.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [DesignerCategory("Code")]
    public class ExportResultStatDetailSum : DataTable
    {
        // TBL_EXPORT_RESULT_STAT_DETAIL_SUM
        public const string TABLE_NAME = "EXPORT_RESULT_STAT_DETAIL_SUM";
        public const string DATE_FIELD = "DATE";
        public const string DEP_ID_FIELD = "DEP_ID";
        public const string DEP_NAME_FIELD = "DEP_NAME";
        public const string ACCOUNT_DESC_FIELD = "ACCOUNT_DESC";
        public const string ACCOUNT_DESC_TRANSLATED_FIELD = "ACCOUNT_DESC_TRANSLATED";
        public const string HOURS_FIELD = "HOURS";
        public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
        public const string AVG_PAY_PER_HOUR_FIELD = "AVG_PAY_PER_HOUR";
        public const string PAY_SUM_FIELD = "PAY_SUM";


        public ExportResultStatDetailSum()
            : base()
        {
            BuildTable();
        }

        /// <summary>
        /// No primary key or non-null rule is set, so duplicate or partly empty rows are accepted.
        /// </summary>
        private void BuildTable()
        {
            TableName = TABLE_NAME;
            Columns.Add(DATE_FIELD, typeof(DateTime));
            Columns.Add(DEP_ID_FIELD, typeof(int));
            Columns.Add(DEP_NAME_FIELD, typeof(string));
            Columns.Add(ACCOUNT_DESC_FIELD, typeof(string));
            Columns.Add(ACCOUNT_DESC_TRANSLATED_FIELD, typeof(string));
            Columns.Add(HOURS_FIELD, typeof(double));
            Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
            Columns.Add(AVG_PAY_PER_HOUR_FIELD, typeof(double));
            Columns.Add(PAY_SUM_FIELD, typeof(double));
        }

        public void TranslateAccountDesc()
        {
            string accDesc;
            foreach (DataRow row in Rows)
            {
                accDesc = DataHelper.ToString(row[ACCOUNT_DESC_FIELD]);
                row[ACCOUNT_DESC_TRANSLATED_FIELD] = TranslateAccountDesc(accDesc);
            }
        }

        /// <summary>
        /// Prefixes are tested in order and the first match wins; null gives null, and a
        /// description that matches nothing comes back unchanged.
        /// </summary>
        public static string TranslateAccountDesc(string accountDesc)
        {
            string res = null;
            if (accountDesc != null)
            {
                if (accountDesc.StartsWith("Absence_") || accountDesc.StartsWith("Absence "))
                {
                    // Both absence prefixes are 8 characters long, so Absence_Sick becomes the
                    // Absence text, a space, and Sick.
                    res = Resources.GetString("Absence") + " " + accountDesc.Substring(8);
                }
                else if (accountDesc.StartsWith("Extra_"))
                {
                    accountDesc = accountDesc.Substring(6);
                    if (accountDesc.StartsWith("Other_"))
                    {
                        // Extra_ (6 characters) and Other_ (6 characters) are both stripped, so
                        // Extra_Other_Fee gives the ExtraPay text, the Other text and Fee,
                        // separated by spaces.
                        res = Resources.GetString("ExtraPay") + " " + Resources.GetString("Other") + " " + accountDesc.Substring(6);
                    }
                    else
                    {
                        int index = accountDesc.IndexOf(' ');
                        if (index > 0)
                        {
                            // Only the first word is translated, and the rest is kept along with
                            // its leading space: Extra_Night 50% gives the ExtraPay text, a space,
                            // the translation of Night, and then " 50%".
                            res = Resources.GetString("ExtraPay") + " " + CommonFunctions.Translate(accountDesc.Substring(0, index)) + accountDesc.Substring(index);
                        }
                        else
                        {
                            res = Resources.GetString("ExtraPay") + " " + CommonFunctions.Translate(accountDesc);
                        }
                    }
                }
                else if (accountDesc == "Normal")
                {
                    res = Resources.GetString("Normal");
                }
                else if (accountDesc == "Bonus")
                {
                    res = Resources.GetString("Bonus");
                }
                else if (accountDesc.StartsWith("OT"))
                {
                    // No space is inserted: OT50 gives the OT text followed directly by 50. UT,
                    // SHIFT and MoreTime work the same way.
                    res = Resources.GetString("OT") + accountDesc.Substring(2);
                }
                else if (accountDesc.StartsWith("UT"))
                {
                    res = Resources.GetString("UT") + accountDesc.Substring(2);
                }
                else if (accountDesc.StartsWith("SHIFT"))
                {
                    res = Resources.GetString("SHIFT") + accountDesc.Substring(5);
                }
                else if (accountDesc.StartsWith("MoreTime"))
                {
                    res = Resources.GetString("MoreTime") + accountDesc.Substring(8);
                }
                else if (accountDesc.StartsWith("Manual_"))
                {
                    accountDesc = accountDesc.Substring(7);
                    if (accountDesc.StartsWith("Other_"))
                    {
                        res = Resources.GetString("Manual") + " " + Resources.GetString("Other") + " " + accountDesc.Substring(6);
                    }
                    else
                    {
                        // The remainder goes through this method again, so Manual_OT50 gives the
                        // Manual text, a space, and the translation of OT50.
                        res = Resources.GetString("Manual") + " " + TranslateAccountDesc(accountDesc);
                    }
                }
                else if (accountDesc.StartsWith("ShiftRole_") || accountDesc.StartsWith("ShiftRole "))
                {
                    // ShiftRole_ and "ShiftRole " are both 10 characters, so Substring(10) keeps
                    // only the role part.
                    res = Resources.GetString("ShiftRole") + " " + accountDesc.Substring(10);
                }
                else
                {
                    res = accountDesc;
                }
            }
            return res;
        }

        public DataRow[] FindDateRows(DateTime date)
        {
            // The literal carries no time of day, so only rows whose DATE is exactly midnight of
            // that day match.
            return Select(string.Format("{0} = '{1}'", DATE_FIELD, date.ToString("yyyy-MM-dd")));
        }
    }
}
