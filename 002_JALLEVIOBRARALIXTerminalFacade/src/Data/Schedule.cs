/*
 * Schedule is a DataTable of per-day schedule segments for employees by department.
 * FillWithPlanData walks every row of a final plan across an inclusive date range and adds one row
 * per time segment for each day with non-zero time. The addedKeys table lives as long as the
 * instance, so a later call skips any employee, department and date already added. When a
 * ScheduleBreaks table is given, breaks for each added day are also passed to it.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.ComponentModel;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.TerminalFacade.Data;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
	[DesignerCategory("Code")]
	public class Schedule : DataTable
	{
		public const string TABLE_NAME = "Schedule";
		public const string ID_FIELD = "Id";
		public const string EMPLOYEEID_FIELD = "EmployeeId";
		public const string DEPARTMENTID_FIELD = "DepartmentId";
		public const string DATE_FIELD = "Date";
		public const string TYPE_FIELD = "Type";
		public const string FROM_FIELD = "From";
		public const string TO_FIELD = "To";
		public const string BREAK_FIELD = "Break";

        /// <summary>
        /// Keys are "empId_depId_yyyy-MM-dd"; values stay null, only presence matters.
        /// </summary>
        private Hashtable addedKeys = new Hashtable();

		public Schedule() : base()
		{
			this.buildTable() ;
		}

		private void buildTable() 
		{
			this.TableName = TABLE_NAME;

			// Rows added without an Id get the next value, starting at 1.
			DataColumn c = this.Columns.Add(ID_FIELD, typeof(int)) ;
			c.AllowDBNull   = false;
			c.AutoIncrement = true ;
			c.AutoIncrementSeed = 1 ;
			this.PrimaryKey = new DataColumn[]{c};

			c = this.Columns.Add(EMPLOYEEID_FIELD, typeof(int)) ;
			c.AllowDBNull = false ;
			c = this.Columns.Add(DEPARTMENTID_FIELD, typeof(int)) ;
			c.AllowDBNull = false ;
			c = this.Columns.Add(DATE_FIELD, typeof(DateTime)) ;
			c.AllowDBNull = false ;
			c = this.Columns.Add(TYPE_FIELD, typeof(int)) ;
			c.AllowDBNull = false ;
			// From, To and Break hold hours as decimals, so 08:30 is stored as 8.5.
			c = this.Columns.Add(FROM_FIELD, typeof(decimal)) ;
			c.AllowDBNull = false ;
			c = this.Columns.Add(TO_FIELD, typeof(decimal)) ;
			c.AllowDBNull = false ;
			c = this.Columns.Add(BREAK_FIELD, typeof(decimal)) ;
			c.AllowDBNull = false ;
		}

		/// <summary>
		/// finalPlan needs int EMPLOYEE_ID, DEP_ID and PLAN_ID columns plus one column per day
		/// named yyyy-MM-dd. agreedPlan needs a primary key for Rows.Find.
		/// </summary>
		internal void FillWithPlanData(Plan finalPlan, Plan agreedPlan, DateTime startDate, DateTime endDate, ref ScheduleBreaks scheduleBreaks) 
		{
			foreach(DataRow dr in finalPlan.Rows) 
			{
				// Both ends are included: a Monday to Wednesday range visits three days.
				for(DateTime dt=startDate; dt<=endDate; dt=dt.AddDays(1.0)) 
				{
					string col = dt.ToString("yyyy-MM-dd");

					string compString = DataHelper.ToString(dr[col]);
					// A zero-time day adds no key, so a later plan row for the same employee,
					// department and date can still fill it.
					if(Common.CommonFunctions.IsZeroTimeString(compString)) continue;
					Common.TimeStringCol tsc = new JALLEVIO.BRARALIX.Common.TimeStringCol(compString);
					
					int empId = (int)dr["EMPLOYEE_ID"];
					int depId = (int)dr["DEP_ID"];

					string key = string.Format("{0}_{1}_{2}", empId, depId, dt.ToString("yyyy-MM-dd")); 

					// Only the first non-zero plan row for a key is used.
					if(addedKeys.ContainsKey(key)) continue;//Dublicate row;

					this.addedKeys.Add(key, null);

					foreach(Common.TimeString ts in tsc) 
					{
						DataRow drNew = this.NewRow() ;
						drNew[Schedule.EMPLOYEEID_FIELD] = empId ;
						drNew[Schedule.DEPARTMENTID_FIELD] = depId ;
						drNew[Schedule.DATE_FIELD] = dt ;
						drNew[Schedule.TYPE_FIELD] = 0 ;
						drNew[Schedule.FROM_FIELD] = ts.StartTime.TotalHours ;
						drNew[Schedule.TO_FIELD] = ts.EndTime.TotalHours ;
						drNew[Schedule.BREAK_FIELD] = ts.BreakTime.TotalHours ;

						this.Rows.Add(drNew) ;
					}

					// With no break table, only the segment rows are added.
					if(scheduleBreaks == null) continue;

					int planId = (int)dr["PLAN_ID"];
					DataRow drPlan = agreedPlan.Rows.Find(planId);
					//Add required break. Add default if plan not found.
					if(drPlan != null) 
					{
						// The agreed plan's breaks for the same day feed tsc.GetBreaks. Without a
						// matching agreed row, the no-argument overload is used.
						string strCompPlanAgreed = DataHelper.ToString(drPlan[col]);
						Common.TimeStringCol tscPlanAgreed = new JALLEVIO.BRARALIX.Common.TimeStringCol(strCompPlanAgreed);
						scheduleBreaks.AddBreakRows(empId, depId, dt, tsc.GetBreaks(tscPlanAgreed.GetBreaks()));
						
					}
					else 
						scheduleBreaks.AddBreakRows(empId, depId, dt, tsc.GetBreaks());
				}
			}
		}
	}
}
