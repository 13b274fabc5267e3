/*
 * A modal dialog that lists database rows or XML elements as checkable items, grouped by source
 * table, so the user can pick which ones to import or export. Callers fill it with ShowTableData,
 * whose items carry their DataRow in Tag, or ShowXmlData, whose items carry their XmlNode. Both
 * paths find or create a group with findAddGroup and then add items with addListItem. Groups
 * created as disabled are tagged "DISABLED"; their items show greyed out and the ItemCheck handler
 * keeps them unchecked. Pressing OK requires at least one checked item, then copies each checked
 * item's Tag and text into SelectedItems and SelectedItemTexts, which stay null until then.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Controls {
    public class ImportExportSelectForm : Form {
        private System.ComponentModel.IContainer components;
        private Button btnCancel;
        private Button btnOK;
        private ListView lstNodes;
        private ColumnHeader lstNodesColNode;
        private ErrorProvider errorProvider;
        /// <summary>
        /// Tags of the checked items, filled by saveData in the same order as selectedItemTexts, so
        /// the two lists match index for index.
        /// </summary>
        private IList<object> selectedItems;
        private IList<string> selectedItemTexts;
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ImportExportSelectForm));
            btnCancel = new Button();
            btnOK = new Button();
            lstNodes = new ListView();
            lstNodesColNode = new ColumnHeader();
            errorProvider = new ErrorProvider(components);
            ((System.ComponentModel.ISupportInitialize)(errorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            resources.ApplyResources(btnCancel, "btnCancel");
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Name = "btnCancel";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            resources.ApplyResources(btnOK, "btnOK");
            btnOK.Name = "btnOK";
            btnOK.UseVisualStyleBackColor = true;
            btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lstNodes
            // 
            resources.ApplyResources(lstNodes, "lstNodes");
            lstNodes.CheckBoxes = true;
            lstNodes.Columns.AddRange(new ColumnHeader[] {
            lstNodesColNode});
            lstNodes.FullRowSelect = true;
            lstNodes.GridLines = true;
            lstNodes.HeaderStyle = ColumnHeaderStyle.None;
            lstNodes.HideSelection = false;
            lstNodes.Name = "lstNodes";
            lstNodes.UseCompatibleStateImageBehavior = false;
            lstNodes.View = System.Windows.Forms.View.Details;
            lstNodes.ItemCheck += new ItemCheckEventHandler(this.lstNodes_ItemCheck);
            // 
            // lstNodesColNode
            // 
            resources.ApplyResources(lstNodesColNode, "lstNodesColNode");
            // 
            // errorProvider
            // 
            errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink;
            errorProvider.ContainerControl = this;
            // 
            // ImportExportSelectForm
            // 
            this.AcceptButton = btnOK;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = btnCancel;
            this.Controls.Add(lstNodes);
            this.Controls.Add(btnCancel);
            this.Controls.Add(btnOK);
            this.Name = "ImportExportSelectForm";
            this.ShowInTaskbar = false;
            ((System.ComponentModel.ISupportInitialize)(errorProvider)).EndInit();
            this.ResumeLayout(false);
        }

        public IList<object> SelectedItems {
            get { return selectedItems; }
        }

        public IList<string> SelectedItemTexts {
            get { return selectedItemTexts; }
        }

        public ImportExportSelectForm() {
            InitializeComponent();
            if (Definitions.GLOBAL_ICON != null) {
                Icon = Definitions.GLOBAL_ICON;
            }
        }

        /// <summary>
        /// A null table adds nothing, so callers may pass absent sets; a table with no rows still
        /// gets an empty group.
        /// </summary>
        public void ShowTableData(DataTable table, string fieldName) {
            if (table != null) {
                showDataFromTable(table, fieldName);
            }
        }

        public void ShowTableData(RuleSets ruleSets, ExtraPaySets extraPaySets,
                                            ValidRuleSets validRuleSets, FlexRuleSets flexRuleSets,
                                            DefaultBreakSets defaultBreakSets, Countries absenceReasonCountries,
                                            HolidayEditions holidayEditions, ShiftRoles shiftRoles,
                                            SalaryPeriodSets salaryPeriodSets, DataTable salaryAccountTypes,
                                            ExportFiles exportFiles, DataTable simpleDataTypes) {
            // Each set becomes its own group, keyed by its TableName; holiday editions are
            // labelled by EDITION_TEXT and all other sets by NAME.
            ShowTableData(ruleSets, "NAME");
            ShowTableData(extraPaySets, "NAME");
            ShowTableData(validRuleSets, "NAME");
            ShowTableData(flexRuleSets, "NAME");
            ShowTableData(defaultBreakSets, "NAME");
            ShowTableData(absenceReasonCountries, "NAME");
            ShowTableData(holidayEditions, "EDITION_TEXT");
            ShowTableData(shiftRoles, "NAME");
            ShowTableData(salaryPeriodSets, "NAME");
            ShowTableData(salaryAccountTypes, "NAME");
            ShowTableData(exportFiles, "NAME");
            ShowTableData(simpleDataTypes, "NAME");
        }

        private void showDataFromTable(DataTable table, string fieldName) {
            // Table groups are always created as enabled, so every row starts checked and can be
            // unchecked.
            ListViewGroup group = findAddGroup(table.TableName, Resources.GetString(table.TableName), true);
            string text;
            foreach (DataRow row in table.Rows) {
                text = DataHelper.ToString(row[fieldName]);
                addListItem(group, row, text, true);
            }
        }

        private void addListItem(ListViewGroup group, object itemObject, string value, bool enabled) {
            // Group is assigned before Checked because lstNodes_ItemCheck reads item.Group.Tag for
            // any check change it handles.
            ListViewItem listItem = lstNodes.Items.Add(value);
            listItem.Group = group;
            listItem.Checked = enabled;
            if (!enabled) {
                /// 未启用状态，设置变灰色
                listItem.Font = new Font(listItem.Font, FontStyle.Italic);
                listItem.ForeColor = Color.DimGray;
                listItem.BackColor = Color.WhiteSmoke;
            }
            listItem.Tag = itemObject;
        }

        /// <summary>
        /// The enabled flag only takes effect when the group is created; an existing group keeps
        /// the tag it already has.
        /// </summary>
        private ListViewGroup findAddGroup(string groupKey, string groupName, bool enabled) {
            ListViewGroup group;
            if (lstNodes.Groups[groupKey] == null) {
                group = lstNodes.Groups.Add(groupKey, groupName);
                if (!enabled) {
                    group.Tag = "DISABLED";
                }
            }
            else {
                group = lstNodes.Groups[groupKey];
            }
            return group;
        }

        public void ShowXmlData(XmlDocument xmlDoc) {
            ShowXmlData(xmlDoc, null);
        }

        public void ShowXmlData(XmlDocument xmlDoc, string enabledTableName) {
            // Creating the chosen table's group first puts it ahead of every other group in the
            // collection, and it still appears when that table has no elements in the document.
            if (enabledTableName != null) {
                findAddGroup(enabledTableName, Resources.GetString(enabledTableName), true);
            }
            findShowNodes(xmlDoc, "RULE_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "EXTRA_PAY_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "VALID_RULE_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "FLEX_RULE_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "DEFAULT_BREAK_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "ABSENCE_REASONS_COUNTRIES", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "HOLIDAY_EDITIONS", "EDITION_TEXT", enabledTableName);
            findShowNodes(xmlDoc, "SHIFT_ROLES", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "SALARY_PERIOD_SETS", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "SALARY_ACCOUNTS_TYPES", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "EXPORT_FILES", "NAME", enabledTableName);
            findShowNodes(xmlDoc, "SIMPLE_DATA", "NAME", enabledTableName);
        }

        /// <summary>
        /// Elements are matched by the tag name DataHelper derives from the table name. For
        /// example, with enabledTableName "SHIFT_ROLES", only shift role items stay checkable and
        /// the other groups are greyed out; with null, every group is enabled.
        /// </summary>
        private void findShowNodes(XmlDocument xmlDoc, string tableName, string fieldName, string enabledTableName) {
            XmlNodeList nodes = xmlDoc.GetElementsByTagName(DataHelper.GetItemName(tableName));
            bool enabled = enabledTableName == null || enabledTableName == tableName;
            showNodes(tableName, Resources.GetString(tableName), nodes, fieldName, enabled);
        }

        private void showNodes(string groupKey, string groupName, XmlNodeList nodes, string attributeName, bool enabled) {
            ListViewGroup group = findAddGroup(groupKey, groupName, enabled);
            string text;
            foreach (XmlNode node in nodes) {
                // Every matched element must carry the label attribute, because
                // Attributes[attributeName] is read without a check.
                text = node.Attributes[attributeName].Value;
                addListItem(group, node, text, enabled);
            }
        }

        private void btnCancel_Click(object sender, EventArgs e) {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnOK_Click(object sender, EventArgs e) {
            // saveData runs only after validate passes, and the dialog stays open whenever
            // validation fails.
            if (validate() && saveData()) {
                DialogResult = DialogResult.OK;
                Close();
            }
        }

        private bool saveData() {
            // New lists are built on each successful OK, so earlier selections are never carried
            // over.
            selectedItems = new List<object>();
            selectedItemTexts = new List<string>();
            foreach (ListViewItem item in lstNodes.CheckedItems) {
                selectedItems.Add(item.Tag);
                selectedItemTexts.Add(item.Text);
            }
            return true;
        }

        private bool validate() {
            bool hasError = false;

            if (lstNodes.CheckedItems.Count == 0) {
                // If nothing is checked, the list shows the required-value error and the dialog
                // stays open.
                errorProvider.SetError(lstNodes, Resources.GetString("ValueRequired"));
                hasError = true;
            }
            return !hasError;
        }

        private void lstNodes_ItemCheck(object sender, ItemCheckEventArgs e) {
            ListViewItem item = lstNodes.Items[e.Index];
            // Items in a group tagged "DISABLED" are forced back to unchecked, whether the change
            // comes from the user or from code.
            if ("DISABLED".Equals(item.Group.Tag)) {
                e.NewValue = CheckState.Unchecked;
            }
        }
    }
}
