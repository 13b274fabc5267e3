/*
 * Models the department tree as a DataTable in which each row points to its parent through
 * PARENT_DEP_ID. It builds DataView row-filter strings that combine department type, access rights
 * and deletion state. Access is given as a separate table of DEP_ID values: null means
 * unrestricted, an empty table means nothing, and MY_VIEW_DEP_ID can be added to any filter. Tree
 * helpers walk parent links upward (IsParentDep) or children downward (IsChildAccessible,
 * GetChildDepIDs). GetNewRowTable and UpdateDepartmentIDs work as a pair: the first captures added
 * rows by their current ID, and the second later rewrites parent references whose target row's ID
 * has since changed.
 */
using System;
using System.Collections;
using System.Data;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
	public class Departments : DataTable
	{
        public const string TABLE_NAME = "DEPARTMENTS";
        public const string DEP_ID_FIELD = "DEP_ID";
        public const string NAME_FIELD = "NAME";
        public const string FULL_NAME_FIELD = "FULL_NAME";
        public const string PARENT_DEP_ID_FIELD = "PARENT_DEP_ID";
        public const string DEP_TYPE_FIELD = "DEP_TYPE";
        public const string END_DATE_FIELD = "END_DATE";
        public const string DEP_EXPORT_ID_FIELD = "DEP_EXPORT_ID";
        public const string DEP_MUNICIPALITY_ID_FIELD = "MUNICIPALITY_ID";
        public const string SEARCH_FIELD = "SEARCH";

        /// <summary>
        /// Process-wide switch shared by every table passed to IsAccessible. Once the primary-key
        /// lookup throws, it stays true and all later calls use the Select scan instead.
        /// </summary>
        private static bool foundAccesibleDepPrimaryKeyError;

        public Departments()
        {
            buildTable();
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn idColumn = Columns.Add( DEP_ID_FIELD, typeof( int ) );
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };

            Columns.Add( NAME_FIELD, typeof( string ) ).AllowDBNull = false;
            Columns.Add( FULL_NAME_FIELD, typeof( string ) );
            Columns.Add( PARENT_DEP_ID_FIELD, typeof( int ) );
            Columns.Add( DEP_TYPE_FIELD, typeof( char ) );
            Columns.Add( END_DATE_FIELD, typeof( DateTime ) );
            Columns.Add( DEP_EXPORT_ID_FIELD, typeof( string ) );
            Columns.Add( DEP_MUNICIPALITY_ID_FIELD, typeof( int ) );
            Columns.Add( SEARCH_FIELD, typeof( string ) );
        }

        public DataView GetDepartmentView( DataTable accessibleDeps, bool includeDeleted, bool includeMyView, params DepType[] depTypes )
        {
            // The view filters this table live, so rows changed later are re-evaluated against the
            // same filter string.
            return new DataView( this ) { RowFilter = GetDepartmentRowFilter( accessibleDeps, includeDeleted, includeMyView, depTypes ) };
        }

        public static string GetDepTypeFilter( params DepType[] depTypes )
        {
            System.Text.StringBuilder typeFilter = new System.Text.StringBuilder();
            // The Department type is always the first clause. Other requested types are ORed after
            // it, and a Department entry in depTypes is skipped so it is not listed twice. For
            // depTypes {X} the result is DEP_TYPE = '<Department char>' OR DEP_TYPE = '<X char>'.
            typeFilter.AppendFormat( "{0} = '{1}'", DEP_TYPE_FIELD, (char)DepType.Department );
            // there are additional type filters if requested
            foreach ( DepType depType in depTypes )
            {
                // skip department filter
                if ( depType != DepType.Department )
                {
                    if (typeFilter.Length > 0)
                    {
                        typeFilter.Append(" OR ");
                    }
                    typeFilter.AppendFormat("{0} = '{1}'", DEP_TYPE_FIELD, (char)depType);
                }
            }
            return typeFilter.ToString();
        }

        /// <summary>
        /// Joins the parts with AND, e.g. (type filter) AND (DEP_ID IN (3,7) OR DEP_ID = &lt;my
        /// view&gt;) AND END_DATE IS NULL. When accessibleDeps is null no access clause is added at
        /// all, so includeMyView has no effect in that case.
        /// </summary>
        public static string GetDepartmentRowFilter( DataTable accessibleDeps, bool includeDeleted, bool includeMyView, params DepType[] depTypes )
        {
            // get type filter

            string depTypeFilter = GetDepTypeFilter( depTypes );

            // get accessible deps filter
			string accessibleDepsFilter = null;
			if (accessibleDeps != null)
			{
				accessibleDepsFilter = GetAccessibleDepFilter(accessibleDeps, includeMyView);
			}

            // get deleted filter

            string notDeletedFilter = null;
            if ( !includeDeleted )
            {
                notDeletedFilter = string.Format( "{0} IS NULL", END_DATE_FIELD );
            }

            // compose row filter

            System.Text.StringBuilder rowFilter = new System.Text.StringBuilder();
            // Parenthesised because the type filter contains ORs, which would otherwise bind more
            // loosely than the ANDs that follow.
            rowFilter.AppendFormat("({0})", depTypeFilter );
            if (accessibleDepsFilter != null && accessibleDepsFilter.Length > 0)
            {
                // Also parenthesised, because the access filter may end with an OR for the my-view
                // department.
                rowFilter.AppendFormat(" AND ({0})", accessibleDepsFilter);
            }
            if ( notDeletedFilter != null )
            {
                rowFilter.AppendFormat( " AND {0}", notDeletedFilter );
            }

            return rowFilter.ToString();
        }

        /// <summary>
        /// Produces 'DEP_ID IN (3,7)' for a table holding IDs 3 and 7, 'DEP_ID &lt; 0' for an empty
        /// table and 'DEP_ID &gt; 0' for null. These bounds select nothing or everything only while
        /// department IDs are positive. Each row's DEP_ID is cast straight to int, so it must hold
        /// an int.
        /// </summary>
        public static string GetAccessibleDepFilter( DataTable accessibleDeps, bool includeMyView )
        {
            System.Text.StringBuilder accessibleDepsFilter = new System.Text.StringBuilder();
            if ( accessibleDeps != null )
            {
                // convert accessible deps table to string

                if (accessibleDeps.Rows.Count > 0)
                {
                    accessibleDepsFilter.AppendFormat("{0} IN (", DEP_ID_FIELD);

                    bool isFirst = true;

                    foreach (DataRow accessibleDepRow in accessibleDeps.Rows)
                    {
                        int accessibleDepID = (int)accessibleDepRow[DEP_ID_FIELD];

                        if (!isFirst)
                        {
                            accessibleDepsFilter.Append(",");
                        }

                        accessibleDepsFilter.Append(accessibleDepID);
                        isFirst = false;
                    }

                    accessibleDepsFilter.Append(")");
                }

                // if department list is empty - disable access to all
                if (accessibleDepsFilter.Length == 0)
				{
                    accessibleDepsFilter.AppendFormat( "{0} < 0", DEP_ID_FIELD );
                }
            }
            else
            {
                // full access
                accessibleDepsFilter.AppendFormat( "{0} > 0", DEP_ID_FIELD );
            }

            // add also my view
            if (includeMyView)
            {
                if (accessibleDepsFilter.Length > 0)
                {
                    accessibleDepsFilter.Append(" OR ");
                }

                // With includeMyView this clause is ORed on, e.g. 'DEP_ID IN (3,7) OR DEP_ID =
                // <MY_VIEW_DEP_ID>'. For a null table it follows the full-access clause.
                accessibleDepsFilter.AppendFormat("{0} = {1}", DEP_ID_FIELD, Definitions.MY_VIEW_DEP_ID);
            }

            return accessibleDepsFilter.ToString();
        }

        public static DepType GetDepartmentType( DataRow departmentRow )
        {
            // DepType.Unknown is passed to DataHelper.ToEnum as the fallback value for this
            // conversion.
            return (DepType)Common.Data.DataHelper.ToEnum(departmentRow[DEP_TYPE_FIELD], typeof(DepType), DepType.Unknown );
        }

        public string GetDepartmentFullName( int departmentID )
        {
            // Rows.Find searches by the DEP_ID primary key. An unknown ID gives null instead of an
            // exception.
            DataRow departmentRow = this.Rows.Find( departmentID );
            if ( departmentRow != null )
            {
                return DataHelper.ToString( departmentRow[FULL_NAME_FIELD] );
            }

            return null;
        }

        public string GetDepartmentExportID(int departmentID)
        {
            DataRow departmentRow = this.Rows.Find(departmentID);
            if (departmentRow != null)
            {
                return DataHelper.ToString(departmentRow[DEP_EXPORT_ID_FIELD], null);
            }

            return null;
        }

        /// <summary>
        /// Checks my view first, then treats a null accessibleDeps as full access, which matches
        /// GetAccessibleDepFilter.
        /// </summary>
        public static bool IsAccessible( int departmentID, DataTable accessibleDeps )
        {
            if ( departmentID == Definitions.MY_VIEW_DEP_ID )
            {
                // my view is always accessible
                return true;
            }
            else if ( accessibleDeps == null )
            {
                // filter is not defined thus allow all
                return true;
            }
            else
            {
                if (!foundAccesibleDepPrimaryKeyError)
				{
                    try
                    {
						if (accessibleDeps.PrimaryKey == null || accessibleDeps.PrimaryKey.Length == 0)
						{
							// Makes DEP_ID the caller's table primary key when it has none, so
							// Rows.Contains can do a keyed lookup; this change stays on the passed
							// table. Duplicate or null DEP_ID values make this throw, which sets
							// the flag.
							accessibleDeps.PrimaryKey = new DataColumn[] { accessibleDeps.Columns[DEP_ID_FIELD] };
						}
						return accessibleDeps.Rows.Contains(departmentID);
					}
                    catch
                    {
                        foundAccesibleDepPrimaryKeyError = true;
                    }
                }
                
                // Fallback scan, used once the flag is set or after the exception above. It needs
                // only a DEP_ID column, not a key.
                DataRow[] rows = accessibleDeps.Select( string.Format( "{0} = {1}", DEP_ID_FIELD, departmentID ) );
                if ( rows != null )
				{
					return ( rows.Length > 0 );
				}
            }

            return false;
        }

        // Checks whether some child department is accessible
        // - if not then also the parent department shouldn't be accessible because
        // if there is no child accessible then there is no point offering
        // accessible department so high in the tree
        public static bool IsChildAccessible(int departmentID, DataTable departments, DataTable accessibleDeps)
        {
            // get child deps of the department
            DataRow[] childDepRows = departments.Select(string.Format("{0} = {1}", PARENT_DEP_ID_FIELD, departmentID));
            // for each child ...
            foreach (DataRow childDepRow in childDepRows)
            {
                // Recursion goes depth-first and stops at the first accessible descendant; a
                // department with no children returns false. The parent links must not form a
                // cycle, or the recursion never ends.
                int childDepID = (int)childDepRow[DEP_ID_FIELD];
                // ... for some child which is accessible return true
                if (IsAccessible(childDepID, accessibleDeps))
                {
                    return true;
                }
                else
                {
                    // ... try also if it has some child department which is accessible
                    if (IsChildAccessible(childDepID, departments, accessibleDeps))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Walks from departmentID up through PARENT_DEP_ID until it meets parentDepartmentID or
        /// passes the root. With 7→3→1 and 1 having no parent, IsParentDep(1, 7) checks 3, then 1,
        /// and returns true, while IsParentDep(5, 7) reaches -1 and returns false.
        /// </summary>
        public bool IsParentDep(int parentDepartmentID, int departmentID)
        {
            // a department is defined as it's own parent
            // because departments live in a hierarchial tree
            if ( departmentID == parentDepartmentID )
            {
                return true;
            }

            while ( departmentID != -1 )
            {
                // Every ID on the way up must exist in this table. Find returns null for a missing
                // one, and the next line then fails on the null row.
                DataRow departmentRow = this.Rows.Find( departmentID );

                // -1 is the default passed to DataHelper.ToInt for a missing parent, and -1 ends
                // the loop.
                int parentDepID = Common.Data.DataHelper.ToInt( departmentRow[PARENT_DEP_ID_FIELD], -1 );

                if ( parentDepID == 0 )
                {
                    // 0 is treated as no parent
                    parentDepID = -1;
                }

                // Because the root's parent becomes -1, a parentDepartmentID of -1 matches any
                // department whose chain reaches the root.
                if (parentDepID == parentDepartmentID)
                {
                    return true;
                }

                // continue upwards in the tree
                departmentID = parentDepID;
            }

            return false;
        }

        public static bool IsDeleted( DataRow departmentRow )
        {
            // Any non-null END_DATE counts as deleted, whatever date it holds.
            return !( departmentRow[END_DATE_FIELD] == System.DBNull.Value );
        }

        /// <summary>
        /// Keys are the IDs the added rows hold now, and values are the row objects themselves, so
        /// a later change to a row's DEP_ID is visible through this map. Select with
        /// DataViewRowState.Added returns only rows not yet accepted.
        /// </summary>
        public Hashtable GetNewRowTable()
        {
            Hashtable newRowTable = new Hashtable();

            // Obtain added rows
            DataRow[] newRows = this.Select( null, null, DataViewRowState.Added );

            foreach ( DataRow newRow in newRows )
            {
                int newRowID = (int)newRow[DEP_ID_FIELD];

                newRowTable.Add( newRowID, newRow );
            }

            return newRowTable;
        }

        /// <summary>
        /// Null or empty maps do nothing. A PARENT_DEP_ID is rewritten only when it equals a
        /// captured key whose row now has a different DEP_ID. For example, key 12 whose row now has
        /// ID 40 turns every PARENT_DEP_ID of 12 into 40.
        /// </summary>
        public void UpdateDepartmentIDs(Hashtable newRowTable)
        {
            if (newRowTable != null && newRowTable.Count > 0)
            {
                // find rows which contain old departament ID-s and update them

                foreach (DataRow row in this.Rows)
                {
                    // Deleted rows are skipped because reading their current field values throws.
                    if (row.RowState != DataRowState.Deleted)
                    {
                        if ( row[PARENT_DEP_ID_FIELD] != DBNull.Value )
                        {
                            int tableRowID = (int)row[PARENT_DEP_ID_FIELD];

                            if (newRowTable.ContainsKey(tableRowID))
                            {
                                DataRow newRow = (DataRow)newRowTable[tableRowID];
                                int newRowID = (int)newRow[DEP_ID_FIELD];
                                if ( tableRowID != newRowID )
                                {
                                    row[PARENT_DEP_ID_FIELD] = newRowID;
                                }
                            }
                        }
                    }
                }
            }
        }

        public int CountActiveDepartments(bool excludeMyView, params DepType[] depTypes)
        {
            // Builds e.g. '(type filter) AND END_DATE IS NULL AND DEP_ID <> <MY_VIEW_DEP_ID>'.
            // Without excludeMyView the last part is an empty string.
            string filter = string.Format(
                "({0}) AND {1} IS NULL {2}",
                GetDepTypeFilter(depTypes),
                END_DATE_FIELD,
                excludeMyView ? string.Format("AND {0} <> {1}", DEP_ID_FIELD, Definitions.MY_VIEW_DEP_ID) : string.Empty);

            return Select(filter).Length;
        }

        /// <summary>
        /// Returns every descendant ID, not including departmentID itself, with each child followed
        /// directly by its own descendants. With 1 having children 2 and 5, and 2 having child 3,
        /// the result for 1 is 2, 3, 5 when Select yields 2 before 5. Like IsChildAccessible, it
        /// needs acyclic parent links.
        /// </summary>
        public IList<int> GetChildDepIDs(int departmentID)
        {
            IList<int> childIDs = new List<int>();

            // find immediate child deps
            DataRow[] childRows = Select(string.Format("{0} = {1}", PARENT_DEP_ID_FIELD, departmentID));
            foreach (DataRow childRow in childRows)
            {
                int childID = (int)childRow[DEP_ID_FIELD];
                childIDs.Add(childID);
                // Find all descendants depth-first
                // Recursively get the descendants of all of the department's children.
                IList<int> grandchildIDs = GetChildDepIDs(childID);
                foreach (int grandchildID in grandchildIDs)
                {
                    childIDs.Add(grandchildID);
                }
            }
            
            return childIDs;
        }
    }

    // to be used by DataGridView
    public struct DepartmentRecord
    {
        private int departmentID;
        private string departmentName;

        public string DepartmentName
        {
            get { return departmentName; }
            set { departmentName = value; }
        }

        public int DepartmentID
        {
            get { return departmentID; }
            set { departmentID = value; }
        }

        public DepartmentRecord(int departmentID, string departmentName)
        {
            this.departmentID = departmentID;
            this.departmentName = departmentName;
        }

        /// <summary>
        /// FULL_NAME must hold a string here, because a DBNull value fails the direct cast.
        /// </summary>
        public DepartmentRecord(DataRow departmentRow)
        {
            this.departmentID = (int)departmentRow[Departments.DEP_ID_FIELD];
            this.departmentName = (string)departmentRow[Departments.FULL_NAME_FIELD];
        }

        /// <summary>
        /// Returns the full name, so list and grid controls show it as the item text.
        /// </summary>
        public override string ToString()
        {
            return departmentName;
        }
    }
}
