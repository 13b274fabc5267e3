/*
 * Gathers one day's salary, paid time, bonus time and worked time strings as a value type. Add
 * sums another item into this one, field by field. Because it is a struct, a copy read from a
 * DataRow cell must be stored back after it is changed.
 */
using System;

namespace JALLEVIO.BRARALIX.Common.Data
{
    public struct CalcSalaryItem
    {
        private double salary;
        public double Salary
        {
            get { return salary; }
            set { salary = value; }
        }

        private TimeSpan payTime;
        public TimeSpan PayTime
        {
            get { return payTime; }
            set { payTime = value; }
        }

        private TimeSpan bonusTime;
        public TimeSpan BonusTime
        {
            get { return bonusTime; }
            set { bonusTime = value; }
        }

        private TimeStringCol workedTS;
        public TimeStringCol WorkedTS
        {
            get { return workedTS; }
            set { workedTS = value; }
        }

        public CalcSalaryItem(double salary, TimeSpan payTime, TimeStringCol workedTS)
            : this()
        {
            this.salary = salary;
            this.payTime = payTime;
            this.workedTS = workedTS;
        }

        public void Add(CalcSalaryItem item)
        {
            // The sums go field by field: salary 100 plus 50 gives 150, and pay time 2h plus 3h
            // gives 5h.
            salary += item.salary;
            payTime += item.payTime;
            bonusTime += item.bonusTime;
            // If this item has no worked times yet, it takes the other item's collection as it is;
            // otherwise it keeps the result of Join.
            if (this.workedTS != null)
                this.workedTS = this.workedTS.Join(item.workedTS);
            else
                this.workedTS = item.workedTS;
        }
    }
}
