/*
 * Builds a borderless, topmost pop-up window, kept off the taskbar and placed by its owner, that
 * holds one month calendar on which only a single day can be selected.
 */
using System.Drawing;
using System.Windows.Forms;

namespace JALLEVIO.BRARALIX.Common.Controls
{
    /// <summary>
    /// Borderless pop-up of <seealso cref="ExtendedDateTimePicker"/> that holds one month calendar.
    /// </summary>
    public class CalendarForm : Form
    {
        internal MonthCalendar monthCalendar;

        public CalendarForm()
        {
            monthCalendar = new MonthCalendar();
            monthCalendar.Location = new Point(0, 0);
            monthCalendar.MaxSelectionCount = 1;
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            Controls.Add(monthCalendar);
            // The calendar sits at 0,0 and the client area takes its size, so the calendar fills
            // the form exactly with no margin.
            ClientSize = monthCalendar.Size;
        }
    }
}
