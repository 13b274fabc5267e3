using System.Drawing.Printing;
using System.Windows.Forms;
using System.Drawing;

namespace JALLEVIO.BRARALIX.Common
{
  /// <summary>
  /// Class that handles simple print with one specific line spacing
  /// </summary>
  public class SimplePrintManager
  {
    private PrintDocument printDocument;
    private PrintDialog printDialog;

    private string printString;
    private Font font;

    public SimplePrintManager()
    {
      printDocument = new PrintDocument();
      printDocument.PrintPage += new PrintPageEventHandler(printDocument_PrintPage);

      printDialog = new PrintDialog();
      printDialog.UseEXDialog = true;
      printDialog.Document = printDocument;
    }

    /// <summary>
    /// Performs a print job
    /// </summary>
    /// <param name="owner"></param>
    /// <param name="printString">The string to print</param>
    /// <param name="font">The font to report with</param>
    public void Print(IWin32Window owner, Font font, string printString)
    {
      // Font and text are stored only after the user confirms, because the PrintPage handler reads
      // these fields while Print() runs.
      if(printDialog.ShowDialog(owner) == DialogResult.OK)
      {
        this.font = font;
        this.printString = printString;
        
        printDocument.Print();
      }
    }

    private void printDocument_PrintPage(object sender, PrintPageEventArgs e)
    {
      // Print the text and update the string to print
      int charsFitted;
      int linesFilled;

      // charsFitted counts how much of the remaining text fits inside the margin bounds on this
      // page; drawing uses the same format and bounds, so the cut point matches what was drawn.
      e.Graphics.MeasureString(printString, font, e.MarginBounds.Size, StringFormat.GenericTypographic, out charsFitted, out linesFilled);
      e.Graphics.DrawString(printString, font, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic);

      // Dropping the drawn characters leaves the rest for the next page; if nothing fits
      // (charsFitted of 0), no further pages are requested.
      printString = printString.Substring(charsFitted);

      // If there's more text to print, print more
      e.HasMorePages = (printString.Length > 0 && charsFitted > 0);
    }
  }
}
