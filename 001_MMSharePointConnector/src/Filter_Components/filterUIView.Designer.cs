namespace MMSharePointConnector.Filter_Components
{
	partial class filterUIView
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
			this.viewNames = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// viewNames
			// 
			this.viewNames.Location = new System.Drawing.Point(1, 1);
			this.viewNames.Margin = new System.Windows.Forms.Padding(5, 5, 5, 5);
			this.viewNames.Name = "viewNames";
			this.viewNames.Size = new System.Drawing.Size(312, 27);
			this.viewNames.TabIndex = 0;
			// 
			// filterUIView
			// 
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(192)))), ((int)(((byte)(255)))));
			this.Controls.Add(this.viewNames);
			this.Margin = new System.Windows.Forms.Padding(5, 5, 5, 5);
			this.Name = "filterUIText";
			this.Size = new System.Drawing.Size(318, 30);
			this.ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.ComboBox viewNames;
	}
}
