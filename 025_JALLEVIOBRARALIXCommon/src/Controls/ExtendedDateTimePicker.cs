using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace JALLEVIO.BRARALIX.Common.Controls
{
    [ToolboxItem(true)]
    [ToolboxBitmap(typeof(DateTimePicker))]
    public class ExtendedDateTimePicker : DateTimePicker
    {
        private const int GWL_STYLE = (-16);   // hex 0xfffffff0, decimal -16
        private const int MCM_FIRST = 4096;    // hex 0x1000, decimal 4096
        private const int MCM_GETMINREQRECT = (MCM_FIRST + 9);
        private const int MCS_WEEKNUMBERS = 4;   // hex 0x0004, decimal 4;
        private const int DTM_FIRST = 4096;     // hex 0x1000, decimal 4096
        private const int DTM_GETMONTHCAL = (DTM_FIRST + 8);

        private IContainer components;

        /// <summary>
        /// Flags for ShowWindow
        /// </summary>
        [System.Flags]
        public enum ShowWindowFlags : int
        {
            /// <summary>
            /// Hides the window and activates another window.
            /// </summary>
            SW_HIDE = 0,
            /// <summary>
            /// Activates and displays a window. If the window is minimized or 
            /// maximized, the system restores it to its original size and position. 
            /// An application should specify this flag when displaying the window 
            /// for the first time.
            /// </summary>
            SW_SHOWNORMAL = 1,
            /// <summary>
            /// Activates the window and displays it as a minimized window.
            /// </summary>
            SW_SHOWMINIMIZED = 2,
            /// <summary>
            /// Activates the window and displays it as a maximized window.
            /// </summary>
            SW_SHOWMAXIMIZED = 3,
            /// <summary>
            /// Displays a window in its most recent size and position. This value 
            /// is similar to the SW_SHOWNORMAL, except the window is not activated.
            /// </summary>
            SW_SHOWNOACTIVATE = 4,
            /// <summary>
            /// Activates the window and displays it in its current size and position. 
            /// </summary>
            SW_SHOW = 5,
            /// <summary>
            /// Minimizes the specified window and activates the next top-level 
            /// window in the Z order.
            /// </summary>
            SW_MINIMIZE = 6,
            /// <summary>
            /// Displays the window as a minimized window. This value is similar to
            /// SW_SHOWMINIMIZED, except the window is not activated.
            /// </summary>
            SW_SHOWMINNOACTIVE = 7,
            /// <summary>
            /// Displays the window in its current size and position. This value is 
            /// similar to SW_SHOW, except the window is not activated.
            /// </summary>
            SW_SHOWNA = 8,
            /// <summary>
            /// Activates and displays the window. If the window is minimized or 
            /// maximized, the system restores it to its original size and position. 
            /// An application should specify this flag when restoring a minimized window.
            /// </summary>
            SW_RESTORE = 9,
            /// <summary>
            /// Sets the show state based on the SW_* value specified in the 
            /// STARTUPINFO structure passed to the CreateProcess function by the 
            /// program that started the application.
            /// </summary>
            SW_SHOWDEFAULT = 10,
            /// <summary>
            ///  <b>Windows 2000/XP:</b> Minimizes a window, even if the thread 
            ///  that owns the window is not responding. This flag should only be 
            ///  used when minimizing windows from a different thread.
            /// </summary>
            SW_FORCEMINIMIZE = 11
        };

        [DllImport("User32.dll")]
        private static extern int GetWindowLong(IntPtr h, int index);

        [DllImport("User32.dll")]
        private static extern int SetWindowLong(IntPtr h, int index, int value);

        [DllImport("User32.dll")]
        private static extern IntPtr SendMessage(IntPtr h, int msg, int param, int data);

        [DllImport("User32.dll")]
        private static extern int SendMessage(IntPtr h, int msg, int param, ref Rectangle data);

        [DllImport("User32.dll")]
        private static extern int MoveWindow(IntPtr h, int x, int y, int width, int height, bool repaint);

		[DllImport("User32.dll")]
		public static extern int ShowWindow(IntPtr hWnd, short cmdShow);

        /// <summary>
        /// One pop-up form per picker, reused for every drop-down on the Vista/7 path and hidden
        /// rather than closed between uses.
        /// </summary>
        CalendarForm calendarForm = new CalendarForm();

        /// <summary>
        /// Initialized the CalendarControl.
        /// </summary>
        public ExtendedDateTimePicker()
        {
            InitializeComponent();
			// To create the first time calendar form avoiding closing bug.
			calendarForm.Show();
			calendarForm.Hide();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                calendarForm.Dispose();
            }
            base.Dispose(disposing);
        }

        #region extra component initialization
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.ValueChanged += new EventHandler(ExtendedDateTimePicker_ValueChanged);
            this.Leave += new EventHandler(ExtendedDateTimePicker_Leave);
            this.KeyDown += new KeyEventHandler(ExtendedDateTimePicker_KeyDown);
            this.ResumeLayout(false);
        }
        #endregion

        /// <summary>
        /// The setter also updates the pop-up calendar right away; the native calendar only reads
        /// this value when it drops down.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public bool ShowWeekNumbers
        {
            get { return m_ShowWeekNumbers; }
            set
            {
                calendarForm.monthCalendar.ShowWeekNumbers = value;
                m_ShowWeekNumbers = value;
            }
        }

        private bool m_ShowWeekNumbers;

        protected override void OnDropDown(EventArgs e)
        {
            // On this path base.OnDropDown is never called, so the DropDown event is not raised.
            if (vistaBasedOS)
            {
                // Visibility is read first so that a drop-down while the pop-up is already open
                // closes it.
                bool fVisible = calendarForm.Visible;

                // Setting ShowUpDown on and back off makes the control rebuild its native window,
                // which drops the native calendar so only calendarForm appears.
                ShowUpDown = true;
                ShowUpDown = false;

                if (fVisible == false)
                {
                    // Requires the picker to be hosted on a form and to have a Parent.
                    Form f = FindForm();

                    // Moving the form or the parent keeps the pop-up under the picker; a click on
                    // either, or the form closing, hides it.
                    f.Move += new EventHandler(Parent_Move);
                    Parent.Move += new EventHandler(Parent_Move);

                    f.Click += new EventHandler(Parent_Click);
                    Parent.Click += new EventHandler(Parent_Click);

                    f.FormClosing += new FormClosingEventHandler(Parent_Click);

                    // The form is sized to the calendar so no border area shows around it.
                    calendarForm.Size = calendarForm.monthCalendar.Size;

                    updateCalendarFormValue();

                    // 4 is SW_SHOWNOACTIVATE, so keyboard focus stays on the picker and Escape or
                    // Return still reach its KeyDown handler.
                    ShowWindow(calendarForm.Handle, (short)4); // Show the window in its recent size and position (without activation).

                    // Parent coordinates of the picker's bottom-left corner, turned into screen
                    // coordinates: Left 10, Top 20, Height 21 puts the pop-up at parent point (10,
                    // 41).
                    calendarForm.Location = Parent.PointToScreen(new Point(Left, Top + Height));
                }
                else
                {
                    calendarForm.Hide();
                }
            }
            else
            {
                // The handle of the native month calendar that the picker has just dropped down.
                IntPtr hCal = SendMessage(Handle, DTM_GETMONTHCAL, 0, 0);
                int dwCalVal = GetWindowLong(hCal, GWL_STYLE);

                if (ShowWeekNumbers)
                {
                    dwCalVal |= MCS_WEEKNUMBERS;
                }
                else
                {
                    dwCalVal &= ~MCS_WEEKNUMBERS;
                }

                Rectangle r=new Rectangle();
                // The style is set before measuring, so the minimum size includes the week-number
                // column when it is on.
                SetWindowLong(hCal, GWL_STYLE, dwCalVal);
                SendMessage(hCal, MCM_GETMINREQRECT, 0, ref r);
                // Resized to the minimum size, 2 pixels wider, with its top-left at the
                // drop-down's origin.
                MoveWindow(hCal, 0, 0, r.Right + 2, r.Bottom,
                    true);

                base.OnDropDown(e);
            }
        }

        /// <summary>
        /// Handlers are detached while range and selection are set, so these assignments neither
        /// write back to Value, which would re-enter through ValueChanged, nor hide the pop-up.
        /// </summary>
        void updateCalendarFormValue()
        {
            // Remove events.
            calendarForm.monthCalendar.DateSelected -= new DateRangeEventHandler(monthCalendar_DateSelected);
            calendarForm.monthCalendar.DateChanged -= new DateRangeEventHandler(monthCalendar_DateChanged);

            // After adding the child to the process the monthCalendar.MaxDate becomes equal to DateTimePicker.MaxDate.
            // Even then, if the MonthCalendar.MaxDate > MonthCalendar.MinDate coding "monthCalendar.MinDate = monthCalendar.MaxDate = this.MaxDate" has issue.
            if (calendarForm.monthCalendar.MinDate < this.MinDate)
            {
                calendarForm.monthCalendar.MaxDate = this.MaxDate;
                calendarForm.monthCalendar.MinDate = this.MinDate;
            }
            else
            {
                calendarForm.monthCalendar.MinDate = this.MinDate;
                calendarForm.monthCalendar.MaxDate = this.MaxDate;
            }

            // Select the new value.
            calendarForm.monthCalendar.SelectionStart = this.Value;

            // Enable events.
            calendarForm.monthCalendar.DateSelected += new DateRangeEventHandler(monthCalendar_DateSelected);
            calendarForm.monthCalendar.DateChanged += new DateRangeEventHandler(monthCalendar_DateChanged);
        }

        /// <summary>
        /// Also used for FormClosing, since it only needs EventArgs.
        /// </summary>
        void Parent_Click(object sender, EventArgs e)
        {
            calendarForm.Hide();
        }

        void Parent_Move(object sender, EventArgs e)
        {
            if (calendarForm.Visible == true)
            {
                // If the parent is hidden, the pop-up is hidden instead of being left on screen
                // alone.
                if (Parent.Visible)
                {
                    calendarForm.Location = Parent.PointToScreen(new Point(Left, Top + Height));
                }
                else
                {
                    calendarForm.Hide();
                }
            }
        }
        #region extra control events

        /// <summary>
        /// Evaluated once per process; only Windows 7 and Vista use the custom pop-up, and every
        /// other version takes the native path.
        /// </summary>
        static bool vistaBasedOS = CommonFunctions.IsWindows7System() || CommonFunctions.IsWindowsVistaSystem();

        /// <summary>
        /// Fires while the user browses, so Value follows without closing the pop-up.
        /// </summary>
        void monthCalendar_DateChanged(object sender, DateRangeEventArgs e)
        {
            Value = calendarForm.monthCalendar.SelectionStart;
        }

        void monthCalendar_DateSelected(object sender, DateRangeEventArgs e)
        {
            // Setting Value raises ValueChanged, which syncs the calendar again before the form is
            // hidden.
            Value = calendarForm.monthCalendar.SelectionStart;
            calendarForm.Refresh();
            calendarForm.Hide();
        }

        private void ExtendedDateTimePicker_Leave(object sender, EventArgs e)
        {
            calendarForm.Hide();
        }

        private void ExtendedDateTimePicker_ValueChanged(object sender, EventArgs e)
        {
            updateCalendarFormValue();

            // While hidden, the form is shown at zero size without activation and then hidden, so
            // the calendar repaints with the new value without appearing on screen.
            if (calendarForm.Visible == false)
            {
                calendarForm.Size = new Size(0, 0);
                ShowWindow(calendarForm.Handle, (short)4); // avoid closing bug.

                // To avoid closing effect.
                calendarForm.monthCalendar.Refresh();
                calendarForm.Hide();
            }
        }
        #endregion

        #region keyboard reactions
        private void ExtendedDateTimePicker_KeyDown(object sender, KeyEventArgs e)
        {
            if ((e.KeyCode == Keys.Escape) || (e.KeyCode == Keys.Return))
            {
                if (calendarForm.Visible == true)
                {
                    calendarForm.Hide();
                }
            }
        } 
        #endregion
    }
}
