using System;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents an employees children.
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class EmployeeChildren : DataTable
	{
		#region Public Constants
		public const string TABLE_NAME      = "EMPLOYEE_CHILDREN";
		public const string ID_FIELD        = "ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string NAME_FIELD      = "NAME";
		public const string BIRTH_DATE_FIELD = "BIRTH_DATE";
		public const string GENDER_FIELD      = "GENDER";
		public const string SPECIAL_CONDITION_FIELD = "SPECIAL_CONDITION";
		#endregion

		#region Private fields
		/// <summary>
		/// EmployeeID is not written into rows by this class; each row carries its own EMPLOYEE_ID.
		/// </summary>
		private int employeeID;
		#endregion

		#region Public properties
		/// <summary>
		/// The database ID of the employee to which these children belong.
		/// </summary>
		public int EmployeeID
		{
			get { return employeeID; }
			set { employeeID = value; }
		}
		#endregion


		#region Constructor
		/// <summary>
		/// Constructor
		/// </summary>
		public EmployeeChildren()
		{
			buildTable();
		}

		public EmployeeChildren(int employeeID) : this()
		{
			this.employeeID = employeeID;
		}
		#endregion

		#region Private functions
		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn column;
			
			column = Columns.Add(ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] {column};

			column = Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			Columns.Add(NAME_FIELD, typeof(string));

			Columns.Add(GENDER_FIELD, typeof(int));
			
			column = Columns.Add(BIRTH_DATE_FIELD, typeof(DateTime));
			column.AllowDBNull = false;

			// The value 'C' marks an ill child; see isIll.
			Columns.Add(SPECIAL_CONDITION_FIELD, typeof(char));
		}
		#endregion

		
		#region Public functions
		/// <summary>
		/// Counts the number of children
		/// </summary>
		/// <param name="date">Count the number of children as of this date.</param>
		/// <param name="childAge">Count the children whose age does not exceed this number of years.</param>
		/// <param name="childIllAge">Count the children whose ages do not exceed this number of years, provided child is ill.</param>
		/// <param name="childrenIllCount">Will hold the number of children whose ages do not exceed child ill age.</param>
		/// <returns>The number of children</returns>
		public int CountChildren(DateTime date, int childAge, int childIllAge, out int childrenIllCount)
		{
			int nrOfChildren = 0;
			childrenIllCount = 0;

			foreach (DataRow childRow in Rows)
			{
				if (childRow.RowState != DataRowState.Deleted)
				{
					DateTime birthDate = DataHelper.ToDateTime(childRow[EmployeeChildren.BIRTH_DATE_FIELD]);

					// BIRTH_DATE is declared non-null, so every row has a date to compare.
					if (birthDate <= date)
					{
						int age = CommonFunctions.CalculateAge(birthDate, date);
						bool childIll = isIll(childRow);

						if (age <= childAge || (childIll && age <= childIllAge))
						{						
							nrOfChildren++;
							if (childIll)
							{
								childrenIllCount++;
							}
						}
					}
				}
			}

			return nrOfChildren;

		}

		private static bool isIll(DataRow child)
		{
			// SPECIAL_CONDITION is a char column, so it is compared as text against the
			// one-character string "C".
			string specialCondition = DataHelper.ToString(child[SPECIAL_CONDITION_FIELD]);
			return specialCondition == 'C'.ToString();
		}
		#endregion
	}
}
