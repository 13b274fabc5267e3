/*
 * Applies versioned SQL upgrade scripts to the database named by Configuration.ConnectionString,
 * using scripts embedded as manifest resources of a given assembly. Each resource name ending in
 * ".sql" carries a bracketed "from_to" version pair. Names are sorted and walked once, and each
 * script whose from-version equals the running version moves that version on to its to-version.
 * CheckIfCanUpgrade walks this chain without touching the database. UpgradeDatabase runs the
 * chain's scripts in one transaction, optionally rewriting their text first, and commits only when
 * the target version is reached.
 */
#region Usings

using System;
using System.Text;
using System.Reflection;
using System.IO;
using System.Data.SqlClient;

#endregion

namespace JALLEVIO.BRARALIX.Common
{
    public class Upgrader
    {
        /// <summary>
        /// Assembly whose manifest resources are read for script names and contents; it is set once
        /// in the constructor.
        /// </summary>
        private Assembly assembly;

        public Upgrader(Assembly assembly)
        {
            this.assembly = assembly;
        }

        /// <summary>
        /// Example: with resources "x.[1.0_1.1].sql" and "x.[1.1_1.2].sql", current 1.0 and target
        /// 1.2, the first advances to 1.1 and the second reaches 1.2, so the result is true. Only
        /// one pass is made, so a step is found only if it sorts after the step before it.
        /// </summary>
        public bool CheckIfCanUpgrade(Version currentVersion, Version toVersion)
        {
            string[] names = assembly.GetManifestResourceNames();
            Array.Sort(names);
            foreach (string name in names)
            {
                if (name.EndsWith(".sql"))
                {
                    // The first '[' must not be the first character, and the version text runs up
                    // to the first ']'.
                    int firstIndex = name.IndexOf('[');
                    int lastIndex = name.IndexOf(']');
                    if (firstIndex > 0 && lastIndex > 0)
                    {
                        string versionString = name.Substring(firstIndex + 1, lastIndex - firstIndex - 1);
                        if (versionString.Length > 0)
                        {
                            // Empty parts are dropped, so "1.0__1.1" still yields two versions;
                            // any other count skips the resource.
                            string[] numbers = versionString.Split(new char[]{'_'},
                                                                   StringSplitOptions.RemoveEmptyEntries);

                            if (numbers.Length == 2)
                            {
                                // The Version constructor throws for text that is not a version
                                // with two to four numeric parts, which aborts the check.
                                Version version = new Version(numbers[0]);
                                Version nextVersion = new Version(numbers[1]);
                                // Version equality compares every component, so 1.0 does not match
                                // 1.0.0.
                                if (version == currentVersion)
                                {
                                    currentVersion = nextVersion;
                                    if (currentVersion == toVersion)
                                        return true;
                                }
                            }
                        }
                    }
                }
            }

            // Also reached when current already equals target, since equality is tested only after
            // a step.
            return false;
        }

        public bool UpgradeDatabase(Version currentVersion, Version toVersion)
        {
            // Null arrays mean the script text is run without replacements.
            return UpgradeDatabase(currentVersion, toVersion, null, null);
        }

        /// <summary>
        /// The two arrays are paired by index, and replacement happens only if both are non-null.
        /// </summary>
        public bool UpgradeDatabase(Version currentVersion, Version toVersion, string[] stringsToFind, string[] stringsToReplaceWith)
        {
            string[] names = assembly.GetManifestResourceNames();
            Array.Sort(names);

            SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
            SqlTransaction trans = null;

            SqlServerVersion sqlServerVersion = SqlServerVersion.Other;

            try
            {
                connection.Open();

                // The server version is read before the transaction starts, and it decides whether
                // scripts are adapted for Azure.
                sqlServerVersion = CommonFunctions.GetSQLServerVersion(connection);

                trans = connection.BeginTransaction();

                // For an unsupported server this throws instead of returning false, so the catch
                // block rolls back.
                if (checkSQLServerVersion(sqlServerVersion))
                {
                    foreach (string name in names)
                    {
                        if (name.EndsWith(".sql"))
                        {
                            int firstIndex = name.IndexOf('[');
                            int lastIndex = name.IndexOf(']');
                            if (firstIndex > 0 && lastIndex > 0)
                            {
                                string versionString = name.Substring(firstIndex + 1, lastIndex - firstIndex - 1);
                                if (versionString.Length > 0)
                                {
                                    string[] numbers = versionString.Split(new char[] { '_' },
                                                                           StringSplitOptions.RemoveEmptyEntries);

                                    if (numbers.Length == 2)
                                    {
                                        Version version = new Version(numbers[0]);
                                        Version nextVersion = new Version(numbers[1]);
                                        if (version == currentVersion)
                                        {
                                            if (stringsToFind != null && stringsToReplaceWith != null)
                                            {
                                                executeSqlFile(name, connection, trans, sqlServerVersion, stringsToFind, stringsToReplaceWith);
                                            }
                                            else
                                            {
                                                executeSqlFile(name, connection, trans, sqlServerVersion);
                                            }
                                            
                                            // Only the local copy of the parameter advances; the
                                            // caller's value is unchanged.
                                            currentVersion = nextVersion;
                                            if (currentVersion == toVersion)
                                            {
                                                // Every script executed so far belongs to this
                                                // transaction, so the whole chain commits together.
                                                trans.Commit();
                                                return true;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // The target was never reached, so all applied scripts are undone and false is
                // returned.
                trans.Rollback();
            }
            catch (Exception ex)
            {
                if (trans != null)
                {
                    // Rolls back before rethrowing so that a failed script leaves no partial
                    // upgrade.
                    trans.Rollback();
                }
                throw ex;
            }
            finally
            {
                // Runs on every path, including after a commit or a rethrow.
                connection.Close();
            }
            return false;
        }

        /// <summary>
        /// Never returns false; a rejected version surfaces as an exception with a localized
        /// message.
        /// </summary>
        private bool checkSQLServerVersion(SqlServerVersion version)
        {
            if (version == SqlServerVersion.Other)
            {
                throw new ApplicationException(Resources.GetString("WrongSQLServerVersion"));
            }

            return true;
        }

        private string getSQL(string fileName, SqlServerVersion sqlServerVersion)
        {
            Stream stream = assembly.GetManifestResourceStream(fileName);
            // Scripts are decoded with code page 1257, so they must be saved in that encoding.
            StreamReader sr = new StreamReader(stream, Encoding.GetEncoding(1257));
            string sql = sr.ReadToEnd();
            if (sqlServerVersion == SqlServerVersion.SQL_Azure)
            {
                // Only Azure scripts are rewritten; other servers receive the text unchanged.
                sql = CommonFunctions.RemoveNotSupportedSQLAzureFeatures(sql);
            }
            return sql;
        }

        private void executeSqlFile(string fileName, SqlConnection connection, SqlTransaction trans, SqlServerVersion sqlServerVersion)
        {
            string sql = getSQL(fileName, sqlServerVersion);
            executeSqlString(sql, connection, trans);
        }

        /// <summary>
        /// Applies a single find/replace pair before execution.
        /// </summary>
        private void executeSqlFile(string fileName, SqlConnection connection, SqlTransaction trans, SqlServerVersion serverVersion, string stringToFind, string replaceWith)
        {
            string sql = getSQL(fileName, serverVersion);
            sql = sql.Replace(stringToFind, replaceWith);
            executeSqlString(sql, connection, trans);
        }

        private void executeSqlFile(string fileName, SqlConnection connection, SqlTransaction trans, SqlServerVersion serverVersion, string[] stringsToFind, string[] stringsToReplaceWith)
        {
            string sql = getSQL(fileName, serverVersion);

            if (stringsToFind != null && stringsToReplaceWith != null)
            {
                // Pairs apply in order, so later pairs see earlier results: find {"A","B"} with
                // replace {"B","C"} turns "A" into "C". The replace array must be at least as long
                // as the find array.
                for (int i = 0; i < stringsToFind.Length; i++ )
                {
                    string stringToFind = stringsToFind[i];
                    string replaceWith = stringsToReplaceWith[i];
                    sql = sql.Replace(stringToFind, replaceWith);
                }
            }

            executeSqlString(sql, connection, trans);
        }

        private void executeSqlString(string sqlString, SqlConnection connection, SqlTransaction trans)
        {
            // The command is enlisted in the open transaction, which SqlClient requires while one
            // is active; the whole script is sent as one batch.
            SqlCommand cmd = new SqlCommand(sqlString, connection, trans);

            try
            {
                cmd.ExecuteNonQuery();
            }
            finally
            {
                // Disposed even when execution fails; the exception still reaches
                // UpgradeDatabase's catch block.
                cmd.Dispose();
            }
        }

    }
}
