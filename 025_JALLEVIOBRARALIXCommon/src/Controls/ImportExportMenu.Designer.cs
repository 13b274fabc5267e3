namespace JALLEVIO.BRARALIX.Common.Controls
{
  partial class ImportExportMenu
  {
    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources =
          new System.ComponentModel.ComponentResourceManager(typeof(ImportExportMenu));
      this.menuStrip = new System.Windows.Forms.MenuStrip();
      this.mniFile = new System.Windows.Forms.ToolStripMenuItem();
      this.mniSaveToFile = new System.Windows.Forms.ToolStripMenuItem();
      this.mniImportFromFile = new System.Windows.Forms.ToolStripMenuItem();
      this.saveFileDialog = new System.Windows.Forms.SaveFileDialog();
      this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
      this.menuStrip.SuspendLayout();
      this.SuspendLayout();
      // 
      // menuStrip
      // 
      this.menuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
          this.mniFile});
      resources.ApplyResources(this.menuStrip, "menuStrip");
      this.menuStrip.Name = "menuStrip";
      // 
      // mniFile
      // 
      this.mniFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
          this.mniSaveToFile,
          this.mniImportFromFile});
      this.mniFile.Name = "mniFile";
      resources.ApplyResources(this.mniFile, "mniFile");
      // 
      // mniSaveToFile
      // 
      resources.ApplyResources(this.mniSaveToFile, "mniSaveToFile");
      this.mniSaveToFile.Name = "mniSaveToFile";
      this.mniSaveToFile.Click += new System.EventHandler(this.mniSaveToFile_Click);
      // 
      // mniImportFromFile
      // 
      resources.ApplyResources(this.mniImportFromFile, "mniImportFromFile");
      this.mniImportFromFile.Name = "mniImportFromFile";
      this.mniImportFromFile.Click += new System.EventHandler(this.mniImportFromFile_Click);
      // 
      // saveFileDialog
      // 
      this.saveFileDialog.DefaultExt = "xml";
      resources.ApplyResources(this.saveFileDialog, "saveFileDialog");
      // 
      // openFileDialog
      // 
      this.openFileDialog.DefaultExt = "xml";
      resources.ApplyResources(this.openFileDialog, "openFileDialog");
      this.openFileDialog.Multiselect = true;
      // 
      // ImportExportMenu
      // 
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.menuStrip);
      this.Name = "ImportExportMenu";
      this.menuStrip.ResumeLayout(false);
      this.menuStrip.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();
    }

    private System.Windows.Forms.MenuStrip menuStrip;
    private System.Windows.Forms.ToolStripMenuItem mniFile;
    private System.Windows.Forms.ToolStripMenuItem mniSaveToFile;
    private System.Windows.Forms.ToolStripMenuItem mniImportFromFile;
    private System.Windows.Forms.SaveFileDialog saveFileDialog;
    private System.Windows.Forms.OpenFileDialog openFileDialog;
  }
}
