/*
 * A print preview dialog that opens maximized and centered on its parent, answers Escape through a
 * cancel button, and prints through a caller-supplied PrintDialog. The constructor builds the
 * form, applies this class's resources to the built-in tool strip items, and swaps the stock print
 * button for a new one whose click shows the print dialog before printing. The Shown handler
 * applies a global icon and sends the cancel button to the back.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Printing;
using System.ComponentModel;
using System.Windows.Forms.Design;

namespace JALLEVIO.BRARALIX.Common.Controls
{
    public class ExtendedPrintPreviewDialog : PrintPreviewDialog
    {
        #region Declarations

        private IContainer components;
        private Button btnCancel;
        private PrintDialog printDialog;

        #endregion

        #region Dispose

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
        }

        #endregion

        #region Component Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExtendedPrintPreviewDialog));

            btnCancel = new Button();
            this.SuspendLayout();
            resources.ApplyResources(btnCancel, "btnCancel");
            btnCancel.Name = "btnCancel";
            btnCancel.UseVisualStyleBackColor = true;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(btnCancel);
            this.Name = "ExtendedPrintPreviewDialog";
            this.Controls.SetChildIndex(btnCancel, 0);
            this.ResumeLayout(false);
        }
        #endregion

        #region Constructor

        public ExtendedPrintPreviewDialog()
        {
            InitializeComponent();

            this.StartPosition = FormStartPosition.CenterParent;
            this.WindowState = FormWindowState.Maximized;
            // Escape clicks btnCancel; it stays in Controls but is sent to the back once the form
            // is shown.
            this.CancelButton = btnCancel;

            showToolStrip();
            this.Shown += new EventHandler(ExtendedPrintPreviewDialog_Shown);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Only the first ToolStrip is handled. If it has no stock print button, the loop stops
        /// with the items translated but nothing replaced. The stock button is hidden rather than
        /// removed.
        /// </summary>
        private void showToolStrip()
        {
            foreach (Control c in this.Controls)
            {
                if (c is ToolStrip)
                {
                    ToolStrip toolStrip = (ToolStrip)c;
                    translateToolStripItems(toolStrip.Items);
                    ToolStripItem item = toolStrip.Items["printToolStripButton"];
                    if (item == null)
                        break;
                    // Text and image are copied after translation, so the new button carries the
                    // localized values.
                    ToolStripButton button = new ToolStripButton(item.Text, item.Image, new EventHandler(printButton_Clicked), "printToolStripButtonNew");
                    button.DisplayStyle = item.DisplayStyle;
                    toolStrip.Items.Insert(0, button);
                    item.Visible = false;
                    break;
                }
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Must be set, with a Document, before the print button is clicked. A null value throws
        /// inside the handler and is reported in a message box.
        /// </summary>
        public PrintDialog PrintDialogContol
        {
            set { printDialog = value; }
            get { return printDialog; }
        }

        #endregion

        #region Events

        private void ExtendedPrintPreviewDialog_Shown(object sender, EventArgs e)
        {
            if (Definitions.GLOBAL_ICON != null)
                this.Icon = Definitions.GLOBAL_ICON;
            btnCancel.SendToBack();
        }

        private void translateToolStripItems(ToolStripItemCollection items)
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExtendedPrintPreviewDialog));
            foreach (ToolStripItem item in items)
            {
                resources.ApplyResources(item, item.Name);
            }
        }


        private void printButton_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Printing runs only when the user confirms. Any exception from the dialog or
                // printing is shown with a localized error caption.
                if (printDialog.ShowDialog(this) == DialogResult.OK)
                {
                    printDialog.Document.Print();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Resources.GetString("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }  

        #endregion
    }
}
