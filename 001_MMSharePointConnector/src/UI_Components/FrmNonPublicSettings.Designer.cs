namespace MMSharePointConnector.UI_Components
{
    partial class frmNonPublicSettings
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmNonPublicSettings));
            this.chkShowSyncActivityPane = new System.Windows.Forms.CheckBox();
            this.chkCreateXMLFile = new System.Windows.Forms.CheckBox();
            this.txtLogFile = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.chkSaveAtEveryWrite = new System.Windows.Forms.CheckBox();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.btnDeleteUserGroupingFiles = new System.Windows.Forms.Button();
            this.chkShowUpdateOnBrowserClose = new System.Windows.Forms.CheckBox();
            this.chkCreateNestedLog = new System.Windows.Forms.CheckBox();
            this.btnDelExtensionImages = new System.Windows.Forms.Button();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.chkShowStandardDocumentLibraries = new System.Windows.Forms.CheckBox();
            this.flowLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // chkShowSyncActivityPane
            // 
            this.chkShowSyncActivityPane.AutoSize = true;
            this.chkShowSyncActivityPane.Location = new System.Drawing.Point(12, 12);
            this.chkShowSyncActivityPane.Name = "chkShowSyncActivityPane";
            this.chkShowSyncActivityPane.Size = new System.Drawing.Size(147, 17);
            this.chkShowSyncActivityPane.TabIndex = 1;
            this.chkShowSyncActivityPane.Text = "Show Sync Activity Panel";
            this.chkShowSyncActivityPane.UseVisualStyleBackColor = true;
            // 
            // chkCreateXMLFile
            // 
            this.chkCreateXMLFile.AutoSize = true;
            this.chkCreateXMLFile.Location = new System.Drawing.Point(199, 12);
            this.chkCreateXMLFile.Name = "chkCreateXMLFile";
            this.chkCreateXMLFile.Size = new System.Drawing.Size(177, 17);
            this.chkCreateXMLFile.TabIndex = 2;
            this.chkCreateXMLFile.Text = "Create Nested XML Activity Log";
            this.chkCreateXMLFile.UseVisualStyleBackColor = true;
            // 
            // txtLogFile
            // 
            this.txtLogFile.Location = new System.Drawing.Point(84, 64);
            this.txtLogFile.Name = "txtLogFile";
            this.txtLogFile.Size = new System.Drawing.Size(237, 20);
            this.txtLogFile.TabIndex = 3;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(9, 68);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(73, 13);
            this.label1.TabIndex = 4;
            this.label1.Text = "Log Directory:";
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(95, 228);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(75, 23);
            this.cmdOK.TabIndex = 5;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(211, 228);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(75, 23);
            this.cmdCancel.TabIndex = 6;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            // 
            // chkSaveAtEveryWrite
            // 
            this.chkSaveAtEveryWrite.AutoSize = true;
            this.chkSaveAtEveryWrite.Location = new System.Drawing.Point(199, 35);
            this.chkSaveAtEveryWrite.Name = "chkSaveAtEveryWrite";
            this.chkSaveAtEveryWrite.Size = new System.Drawing.Size(309, 17);
            this.chkSaveAtEveryWrite.TabIndex = 7;
            this.chkSaveAtEveryWrite.Text = "Save XML file on every write (Avoid using unless necessary)";
            this.chkSaveAtEveryWrite.UseVisualStyleBackColor = true;
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            // 
            // btnDeleteUserGroupingFiles
            // 
            this.btnDeleteUserGroupingFiles.Location = new System.Drawing.Point(12, 99);
            this.btnDeleteUserGroupingFiles.Name = "btnDeleteUserGroupingFiles";
            this.btnDeleteUserGroupingFiles.Size = new System.Drawing.Size(158, 23);
            this.btnDeleteUserGroupingFiles.TabIndex = 9;
            this.btnDeleteUserGroupingFiles.Text = "Delete User Grouping Files";
            this.btnDeleteUserGroupingFiles.UseVisualStyleBackColor = true;
            this.btnDeleteUserGroupingFiles.Click += new System.EventHandler(this.btnDeleteUserGroupingFiles_Click);
            // 
            // chkShowUpdateOnBrowserClose
            // 
            this.chkShowUpdateOnBrowserClose.AutoSize = true;
            this.chkShowUpdateOnBrowserClose.Location = new System.Drawing.Point(0, 3);
            this.chkShowUpdateOnBrowserClose.Margin = new System.Windows.Forms.Padding(0, 3, 6, 3);
            this.chkShowUpdateOnBrowserClose.Name = "chkShowUpdateOnBrowserClose";
            this.chkShowUpdateOnBrowserClose.Size = new System.Drawing.Size(233, 17);
            this.chkShowUpdateOnBrowserClose.TabIndex = 10;
            this.chkShowUpdateOnBrowserClose.Text = "Show 'Update on Browser Close' checkbox.";
            this.chkShowUpdateOnBrowserClose.UseVisualStyleBackColor = true;
            // 
            // chkCreateNestedLog
            // 
            this.chkCreateNestedLog.AutoSize = true;
            this.chkCreateNestedLog.Location = new System.Drawing.Point(12, 35);
            this.chkCreateNestedLog.Name = "chkCreateNestedLog";
            this.chkCreateNestedLog.Size = new System.Drawing.Size(161, 17);
            this.chkCreateNestedLog.TabIndex = 11;
            this.chkCreateNestedLog.Text = "Create Standard Nested Log";
            this.chkCreateNestedLog.UseVisualStyleBackColor = true;
            // 
            // btnDelExtensionImages
            // 
            this.btnDelExtensionImages.Location = new System.Drawing.Point(12, 128);
            this.btnDelExtensionImages.Name = "btnDelExtensionImages";
            this.btnDelExtensionImages.Size = new System.Drawing.Size(158, 23);
            this.btnDelExtensionImages.TabIndex = 12;
            this.btnDelExtensionImages.Text = "Delete Extension Images";
            this.btnDelExtensionImages.UseVisualStyleBackColor = true;
            this.btnDelExtensionImages.Click += new System.EventHandler(this.btnDelExtensionImages_Click);
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.flowLayoutPanel1.Controls.Add(this.chkShowUpdateOnBrowserClose);
            this.flowLayoutPanel1.Controls.Add(this.chkShowStandardDocumentLibraries);
            this.flowLayoutPanel1.Location = new System.Drawing.Point(12, 169);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(513, 53);
            this.flowLayoutPanel1.TabIndex = 13;
            // 
            // chkShowStandardDocumentLibraries
            // 
            this.chkShowStandardDocumentLibraries.AutoSize = true;
            this.chkShowStandardDocumentLibraries.Location = new System.Drawing.Point(239, 3);
            this.chkShowStandardDocumentLibraries.Margin = new System.Windows.Forms.Padding(0, 3, 6, 3);
            this.chkShowStandardDocumentLibraries.Name = "chkShowStandardDocumentLibraries";
            this.chkShowStandardDocumentLibraries.Size = new System.Drawing.Size(185, 17);
            this.chkShowStandardDocumentLibraries.TabIndex = 11;
            this.chkShowStandardDocumentLibraries.Text = "Show standard document libraries";
            this.chkShowStandardDocumentLibraries.UseVisualStyleBackColor = true;
            // 
            // frmNonPublicSettings
            // 
            this.AcceptButton = this.cmdOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(531, 260);
            this.Controls.Add(this.flowLayoutPanel1);
            this.Controls.Add(this.btnDelExtensionImages);
            this.Controls.Add(this.chkCreateNestedLog);
            this.Controls.Add(this.btnDeleteUserGroupingFiles);
            this.Controls.Add(this.chkSaveAtEveryWrite);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtLogFile);
            this.Controls.Add(this.chkCreateXMLFile);
            this.Controls.Add(this.chkShowSyncActivityPane);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmNonPublicSettings";
            this.Text = "Diagnostic Settings";
            this.Load += new System.EventHandler(this.frmNonPublicSettings_Load);
            this.flowLayoutPanel1.ResumeLayout(false);
            this.flowLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.CheckBox chkShowSyncActivityPane;
        private System.Windows.Forms.CheckBox chkCreateXMLFile;
        private System.Windows.Forms.TextBox txtLogFile;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.CheckBox chkSaveAtEveryWrite;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.Button btnDeleteUserGroupingFiles;
        private System.Windows.Forms.CheckBox chkShowUpdateOnBrowserClose;
        private System.Windows.Forms.CheckBox chkCreateNestedLog;
        private System.Windows.Forms.Button btnDelExtensionImages;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.Windows.Forms.CheckBox chkShowStandardDocumentLibraries;
    }
}
