/*
 * Adds a File menu that exports items to XML and imports them back, leaving all data work to the
 * host through four events. To save, the host fills a selection form via ShowTableDataRequest, the
 * user picks items and a file, and WriteXmlRequest writes those items into an open XmlWriter. To
 * import, the chosen file is parsed, ShowXmlDataRequest fills the selection form from it, and
 * LoadDataRequest receives the picked items. Each raise helper throws ApplicationException when
 * its event has no subscriber, so a host must handle all four.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Controls
{
  public partial class ImportExportMenu : UserControl
  {
    /// <summary>
    /// The form is passed by ref, so a handler may fill it or replace it, and the menu then shows
    /// whatever form the variable holds.
    /// </summary>
    public delegate void ShowTableDataHandler(ref ImportExportSelectForm selectForm);
    public event ShowTableDataHandler ShowTableDataRequest;

    public delegate void ShowXmlDataHandler(XmlDocument xmlDoc,
        ref ImportExportSelectForm selectForm);
    public event ShowXmlDataHandler ShowXmlDataRequest;

    public delegate void WriteXmlHandler(IList<object> selectedItems,
        ref XmlWriter xmlWriter);
    public event WriteXmlHandler WriteXmlRequest;

    public delegate void LoadDataHandler(IList<object> selectedItems);
    public event LoadDataHandler LoadDataRequest;

    public ImportExportMenu()
    {
      InitializeComponent();
    }

    // save dataset to xml file on disk
    private void mniSaveToFile_Click(object sender, EventArgs e)
    {
      ImportExportSelectForm form = new ImportExportSelectForm();
      // This call is outside the try, so a missing handler's exception leaves the click handler
      // instead of reaching the error message box.
      raiseShowTableData(ref form);
      if (form.ShowDialog(this) == DialogResult.OK)
      {
        // With exactly one item the file name comes from its text, so "Orders" gives "Orders.xml".
        // With several items the name is cleared for the user to type.
        if (form.SelectedItems.Count == 1)
        {
          saveFileDialog.FileName = String.Format("{0}.xml",
              form.SelectedItemTexts[0]);
        }
        else
        {
          saveFileDialog.FileName = null;
        }
        if (saveFileDialog.ShowDialog(this) == DialogResult.OK)
        {
          try
          {
            XmlWriterSettings xmlSettings = new XmlWriterSettings();
            xmlSettings.Indent = true;
            XmlWriter xmlWriter = XmlWriter.Create(
                saveFileDialog.FileName, xmlSettings);
            // Passing true writes standalone="yes" in the XML declaration before the host writes
            // any content.
            xmlWriter.WriteStartDocument(true);
            raiseWriteXml(form.SelectedItems, ref xmlWriter);
            xmlWriter.Flush();
            xmlWriter.Close();
          }
          catch (Exception ex)
          {
            MessageBox.Show(ex.Message, Resources.GetString("Error"),
                MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
        }
      }
    }
    // import xml file to dataset
    private void mniImportFromFile_Click(object sender, EventArgs e)
    {
      if (openFileDialog.ShowDialog(this) == DialogResult.OK)
      {
        try
        {
          XmlDocument xmlDoc = new XmlDocument();
          // With no resolver, the load does not fetch external DTDs or entities that the file
          // refers to.
          xmlDoc.XmlResolver = null;
          xmlDoc.Load(openFileDialog.FileName);
          ImportExportSelectForm form = new ImportExportSelectForm();
          raiseShowXmlData(xmlDoc, ref form);
          if (form.ShowDialog(this) == DialogResult.OK)
          {
            raiseLoadData(form.SelectedItems);
          }
        }
        catch (Exception ex)
        {
          // Parse errors, handler errors and missing-subscriber exceptions raised inside the try
          // all end up in this message box.
          MessageBox.Show(ex.Message, Resources.GetString("Error"),
              MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
      }
    }

    private void raiseShowTableData(ref ImportExportSelectForm selectForm)
    {
      if (ShowTableDataRequest != null)
      {
        ShowTableDataRequest(ref selectForm);
      }
      else
      {
        throw new ApplicationException("Event ShowTableDataRequest " +
            "must be handled!");
      }
    }

    private void raiseShowXmlData(XmlDocument xmlDoc,
        ref ImportExportSelectForm selectForm)
    {
      if (ShowXmlDataRequest != null)
      {
        ShowXmlDataRequest(xmlDoc, ref selectForm);
      }
      else
      {
        throw new ApplicationException("Event ShowXmlDataRequest " +
            "must be handled!");
      }
    }

    private void raiseWriteXml(IList<object> selectedItems,
        ref XmlWriter xmlWriter)
    {
      if (WriteXmlRequest != null)
      {
        WriteXmlRequest(selectedItems, ref xmlWriter);
      }
      else
      {
        throw new ApplicationException("Event WriteXmlRequest " +
            "must be handled!");
      }
    }

    private void raiseLoadData(IList<object> selectedItems)
    {
      if (LoadDataRequest != null)
      {
        LoadDataRequest(selectedItems);
      }
      else
      {
        throw new ApplicationException("Event LoadDataRequest " +
            "must be handled!");
      }
    }
  }
}
