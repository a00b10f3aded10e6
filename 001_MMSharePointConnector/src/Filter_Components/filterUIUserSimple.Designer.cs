namespace MMSharePointConnector.Filter_Components
{
	partial class filterUIUserSimple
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

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.cboUser = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// cboUser
			// 
			this.cboUser.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
						| System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.cboUser.FormattingEnabled = true;
			this.cboUser.Location = new System.Drawing.Point(1, 1);
			this.cboUser.Name = "cboUser";
			this.cboUser.Size = new System.Drawing.Size(255, 21);
			this.cboUser.TabIndex = 7;
			this.cboUser.Text = "Me";
			this.cboUser.SelectedIndexChanged += new System.EventHandler(this.cboUser_SelectedIndexChanged);
			this.cboUser.DropDown += new System.EventHandler(this.cboUser_DropDown);
			// 
			// filterUIUserSimple
			// 
			this.BackColor = System.Drawing.Color.Transparent;
			this.Controls.Add(this.cboUser);
			this.Name = "filterUIUserSimple";
			this.Size = new System.Drawing.Size(258, 25);
			this.ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.ComboBox cboUser;
	}
}
