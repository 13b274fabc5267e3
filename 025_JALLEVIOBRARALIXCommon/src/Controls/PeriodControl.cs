using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.Common.Controls
{
	/// <summary>
	/// контрол для выбора периода дат (начало - конец)
	/// с возможностью шага в несколько дней вперед/назад
	/// и гарантированного установленнго интервала дат
	/// (допустим для выбора месяца или квартала)
	/// </summary>
	public class PeriodControl : UserControl
	{
		/// <summary>
		/// Выдается при попытке изменить даты в контроле
		/// (Объект может запретить данную операцию)
		/// </summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public event ReadyToReadHandler BeforeDatesChange;
		/// <summary>
		/// Выдается после успешного изменения дат
		/// </summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public event InformHandler AfterDatesChange;
		/// <summary>
		/// Выдается после изменения начала периода пользователем
		/// </summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public event InformHandler StartDateChange;
		/// <summary>
		/// Выдается после изменения конца периода пользователем
		/// </summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public event InformHandler EndDateChange;

		/// <summary>
		/// Максимальное количество месяцев, на которое может быть продлен период (по умолчанию 1)
		/// </summary>
		private int maxPeriodLengthInMonths = 1;

		/// <summary>
		/// конструктор
		/// </summary>
		public PeriodControl()
		{
			InitializeComponent();
			// Changing the limits can move the end value, and the flag keeps EndDateChange from
			// being raised for that.
			innerChange = true;
			// установим максимальную длину интервала из MaxPeriodLengthInMonths
			dtpEndDate.MinDate = dtpStartDate.Value;
			dtpEndDate.MaxDate = dtpStartDate.Value.AddMonths(this.maxPeriodLengthInMonths);
			innerChange = false;
		}

		/// <summary>
		/// Максимальное количество месяцев, на которое может быть продлен интервал
		/// </summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public int MaxPeriodLengthInMonths
		{
			get { return maxPeriodLengthInMonths; }
			set
			{
				// Zero and negative lengths are rejected.
				if (value <= 0)
                {
					throw new ApplicationException(Resources.GetString("WrongValue"));
				}

				// The end date limits are recomputed here from the current start with the new length.
				maxPeriodLengthInMonths = value;
				innerChange = true;
				dtpEndDate.MaxDate = dtpStartDate.Value.AddMonths(this.maxPeriodLengthInMonths);
				innerChange = false;
			}
		}

		/// <summary>
		/// Начало периода
		/// </summary>
		public DateTime StartDate
		{
			get { return dtpStartDate.Value.Date; }
			set
			{
				// добавим защиту на внутреннее изменение
				innerChange = true;
				// The start picker's change handler still refreshes the end limits, but
				// StartDateChange is not raised.
				dtpStartDate.Value = value.Date;
				innerChange = false;
			}
		}
		/// <summary>
		/// Конец периода
		/// </summary>
		public DateTime EndDate
		{
			get { return dtpEndDate.Value.Date; }
			set
			{
				// добавим защиту на внутреннее изменение
				innerChange = true;

				// An out-of-range value is clamped to the current limits rather than rejected.
				if (value > dtpEndDate.MaxDate)
				{
					dtpEndDate.Value = dtpEndDate.MaxDate;
				}
				else if (value < dtpEndDate.MinDate)
				{
					dtpEndDate.Value = dtpEndDate.MinDate;
				}
				else
				{
					dtpEndDate.Value = value;
				}

				innerChange = false;
			}
		}

        /// <summary>
        /// Сдвиг периода назад
        /// </summary>
        private void btnPrevDate_Click(object sender, EventArgs e)
        {
            // добавим защиту на внутреннее изменение
			innerChange = true;

            // If a listener vetoes the step, neither date changes and AfterDatesChange is not
            // raised.
            if (this.beforeDatesChange())
            {
                DateTime currentStartDate = dtpStartDate.Value.Date;
                DateTime currentEndDate = dtpEndDate.Value.Date;

                // The length counts both ends, so 3 Nov to 16 Nov gives 14 days, and a single day
                // gives 1 day, never zero.
                TimeSpan difference = currentEndDate.AddDays(1).Subtract(currentStartDate);

                // на случай разовых выходных - недельный интервал в промежутке с понедельника по пятницу
                if (difference.TotalDays == 5 && 
                    currentStartDate.DayOfWeek == DayOfWeek.Monday && 
                    currentEndDate.DayOfWeek == DayOfWeek.Friday)
                {
                    // Monday to Friday is only 5 days but is treated as a week, so a step keeps
                    // Monday to Friday instead of moving to Saturday.
                    difference = new TimeSpan(7, 0, 0, 0);
                }

                // 365 or more days steps by a year, 28 to 364 by a month, and anything shorter by
                // its own length.
                if (difference.TotalDays > 364)
                {// интервал - год
                    currentStartDate = currentStartDate.AddYears(-1);
                    // The end comes from the new start, not from the old end. From 1 Mar it
                    // becomes 28 or 29 Feb, after the day below is taken off.
                    currentEndDate = currentStartDate.AddYears(1);

                    if (currentStartDate.Day == 1)
                    {// при начале периода с первого числа конец - последний день предыдущего периода
                        currentEndDate = currentEndDate.AddDays(-1);
                    }
                }
                else if (difference.TotalDays > 27)
                {// интервал - месяц
                    currentStartDate = currentStartDate.AddMonths(-1);
                    // AddMonths keeps the day of the month where it can, so 15 Jan gives 15 Feb
                    // and 31 Jan gives the last day of February.
                    currentEndDate = currentStartDate.AddMonths(1);

                    if (currentStartDate.Day == 1)
                    {// при начале периода с первого числа конец - последний день месяца
                        currentEndDate = currentEndDate.AddDays(-1);
                    }
                }
                else
                {// интервал в несколько дней
                    // 3–16 Nov (14 days) goes back to 20 Oct–2 Nov, and a Monday–Friday week moves
                    // back 7 days.
                    currentStartDate = currentStartDate.Subtract(difference);
                    currentEndDate = currentEndDate.Subtract(difference);
                }

                dtpStartDate.Value = currentStartDate;
				// вручную вызовем обработку изменения начала интервала,
				// чтобы обновить допустимые границы конца интервала
				this.dtpStartDate_ValueChanged(sender, e);

                // The end is set only after the limits have been refreshed for the new start, so
                // it is checked against the new range and not the old one.
                dtpEndDate.Value = currentEndDate;
                
                // Only the step buttons raise this. Property setters and user edits raise
                // StartDateChange or EndDateChange instead.
                this.afterDatesChange();
            }

			// снимем защиту на внутреннее изменение
			innerChange = false;
        }

		/// <summary>
		/// Инициирование после изменения дат
		/// </summary>
		private void afterDatesChange()
		{
			if (this.AfterDatesChange != null)
			{
				AfterDatesChange(this);
			}
		}
		/// <summary>
		/// Инициирование перед изменением дат
		/// </summary>
		private bool beforeDatesChange()
		{
			bool cancel = false;
			if (BeforeDatesChange != null)
			{
				// With several subscribers, the out value of the last one called decides. Without
				// subscribers the step is allowed.
				BeforeDatesChange(this, out cancel);
			}
			return !cancel;
		}


		/// <summary>
		/// При изменении начала интервала
		/// </summary>
		private void dtpStartDate_ValueChanged(object sender, EventArgs e)
		{
			// снимем ограничение максимума, чтобы новый минимум не вызвал ошибку интервала
			dtpEndDate.MaxDate = DateTimePicker.MaximumDateTime;
			// установим минимум и максимум возможным датам конца интервала
			dtpEndDate.MinDate = dtpStartDate.Value;
			// The end may lie up to maxPeriodLengthInMonths after the start, e.g. 1 month from 3
			// Nov gives 3 Dec.
			dtpEndDate.MaxDate = dtpStartDate.Value.AddMonths(this.maxPeriodLengthInMonths);

			// если изменение внутреннее - ничего не делать
			if (!innerChange)
			{
				// если начало периода устанавливается - выдать событие
				if (this.StartDateChange != null)
				{
					this.StartDateChange(this);
				}
			}
		}

        /// <summary>
        /// Сдвиг периода вперед
        /// </summary>
        private void btnNextDate_Click(object sender, EventArgs e)
        {
			// добавим защиту на внутреннее изменение
			innerChange = true;

            if (this.beforeDatesChange())
            {
                DateTime currentStartDate = dtpStartDate.Value.Date;
                DateTime currentEndDate = dtpEndDate.Value.Date;

                TimeSpan difference = currentEndDate.AddDays(1).Subtract(currentStartDate);

                // на случай разовых выходных - недельный интервал в промежутке с понедельника по пятницу
                if (difference.TotalDays == 5 && 
                    currentStartDate.DayOfWeek == DayOfWeek.Monday && 
                    currentEndDate.DayOfWeek == DayOfWeek.Friday)
                {
                    difference = new TimeSpan(7, 0, 0, 0);
                }

                if (difference.TotalDays > 364)
                {// интервал - год
                    currentStartDate = currentStartDate.AddYears(1);
                    currentEndDate = currentStartDate.AddYears(1);

                    if (currentStartDate.Day == 1)
                    {// при начале периода с первого числа конец - последний день предыдущего периода
                        currentEndDate = currentEndDate.AddDays(-1);
                    }
                }
                else if (difference.TotalDays > 27)
                {// интервал - месяц
                    currentStartDate = currentStartDate.AddMonths(1);
                    currentEndDate = currentStartDate.AddMonths(1);

                    if (currentStartDate.Day == 1)
                    {// при начале периода с первого числа конец - последний день месяца
                        currentEndDate = currentEndDate.AddDays(-1);
                    }
                }
                else
                {// интервал в несколько дней
                    currentStartDate = currentStartDate.Add(difference);
                    currentEndDate = currentEndDate.Add(difference);
                }

                dtpStartDate.Value = currentStartDate;

				// вручную вызовем обработку изменения начала интервала,
				// чтобы обновить допустимые границы конца интервала
				this.dtpStartDate_ValueChanged(sender, e);
				
				dtpEndDate.Value = currentEndDate;

                this.afterDatesChange();
            }

			// снимем защиту на внутреннее изменение
			innerChange = false;
        }

		/// <summary>
		/// При изменении конца интервала
		/// </summary>
		private void dtpEndDate_ValueChanged(object sender, EventArgs e)
		{
			// если изменение внутреннее - ничего не делать
			if (!innerChange)
			{
				// если конец периода устанавливается - выдать событие
				if (this.EndDateChange != null)
				{
					this.EndDateChange(this);
				}
			}
		}

		#region Component Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null ) 
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PeriodControl));
			this.imageList = new System.Windows.Forms.ImageList(this.components);
			this.btnNextDate = new System.Windows.Forms.Button();
			this.btnPrevDate = new System.Windows.Forms.Button();
			this.label4 = new System.Windows.Forms.Label();
			this.lblPeriod = new System.Windows.Forms.Label();
			this.dtpEndDate = new JALLEVIO.BRARALIX.Common.Controls.ExtendedDateTimePicker();
			this.dtpStartDate = new JALLEVIO.BRARALIX.Common.Controls.ExtendedDateTimePicker();
			this.SuspendLayout();
			// 
			// imageList
			// 
			this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
			this.imageList.TransparentColor = System.Drawing.Color.Transparent;
			this.imageList.Images.SetKeyName(0, "PREV");
			this.imageList.Images.SetKeyName(1, "NEXT");
			this.imageList.Images.SetKeyName(2, "FPREV");
			this.imageList.Images.SetKeyName(3, "FNEXT");
			// 
			// btnNextDate
			// 
			resources.ApplyResources(this.btnNextDate, "btnNextDate");
			this.btnNextDate.ImageList = this.imageList;
			this.btnNextDate.Name = "btnNextDate";
			this.btnNextDate.Click += new System.EventHandler(this.btnNextDate_Click);
			// 
			// btnPrevDate
			// 
			resources.ApplyResources(this.btnPrevDate, "btnPrevDate");
			this.btnPrevDate.ImageList = this.imageList;
			this.btnPrevDate.Name = "btnPrevDate";
			this.btnPrevDate.Click += new System.EventHandler(this.btnPrevDate_Click);
			// 
			// label4
			// 
			resources.ApplyResources(this.label4, "label4");
			this.label4.Name = "label4";
			// 
			// lblPeriod
			// 
			resources.ApplyResources(this.lblPeriod, "lblPeriod");
			this.lblPeriod.Name = "lblPeriod";
			// 
			// dtpEndDate
			// 
			this.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			resources.ApplyResources(this.dtpEndDate, "dtpEndDate");
			this.dtpEndDate.Name = "dtpEndDate";
			this.dtpEndDate.ShowWeekNumbers = true;
			this.dtpEndDate.Value = new System.DateTime(2008, 11, 16, 0, 0, 0, 0);
			this.dtpEndDate.ValueChanged += new System.EventHandler(this.dtpEndDate_ValueChanged);
			// 
			// dtpStartDate
			// 
			this.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Short;
			resources.ApplyResources(this.dtpStartDate, "dtpStartDate");
			this.dtpStartDate.Name = "dtpStartDate";
			this.dtpStartDate.ShowWeekNumbers = true;
			this.dtpStartDate.Value = new System.DateTime(2008, 11, 3, 0, 0, 0, 0);
			this.dtpStartDate.ValueChanged += new System.EventHandler(this.dtpStartDate_ValueChanged);
			// 
			// PeriodControl
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.Controls.Add(this.dtpEndDate);
			this.Controls.Add(this.dtpStartDate);
			this.Controls.Add(this.btnNextDate);
			this.Controls.Add(this.btnPrevDate);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.lblPeriod);
			this.Name = "PeriodControl";
			resources.ApplyResources(this, "$this");
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion

		#region Windows Designer generated code

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ImageList imageList;
		private JALLEVIO.BRARALIX.Common.Controls.ExtendedDateTimePicker dtpEndDate;
		private ExtendedDateTimePicker dtpStartDate;
		private System.Windows.Forms.Button btnNextDate;
		private System.Windows.Forms.Button btnPrevDate;
		private System.Windows.Forms.Label label4;
        private Label lblPeriod;

		/// <summary>
		/// Для запрета обработки событий изменения дат в контроле
		/// (для исключения зацикливания обработки событий)
		/// </summary>
		private bool innerChange;
		#endregion
	}
}
