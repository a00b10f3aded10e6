namespace MMSharePointConnector.Filter_Components
{
	partial class filterUIPriority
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
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(filterUIPriority));
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.grpPriority = new System.Windows.Forms.GroupBox();
			this.rbtnPriAny = new System.Windows.Forms.RadioButton();
			this.rbtnPri3 = new System.Windows.Forms.RadioButton();
			this.rbtnPri2 = new System.Windows.Forms.RadioButton();
			this.rbtnPri1 = new System.Windows.Forms.RadioButton();
			this.grpPriority.SuspendLayout();
			this.SuspendLayout();
			// 
			// imageList1
			// 
			this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			this.imageList1.Images.SetKeyName(0, "MMPriority1.bmp");
			this.imageList1.Images.SetKeyName(1, "MMPriority2.bmp");
			this.imageList1.Images.SetKeyName(2, "MMPriority3.bmp");
			// 
			// grpPriority
			// 
			this.grpPriority.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.grpPriority.Controls.Add(this.rbtnPriAny);
			this.grpPriority.Controls.Add(this.rbtnPri3);
			this.grpPriority.Controls.Add(this.rbtnPri2);
			this.grpPriority.Controls.Add(this.rbtnPri1);
			this.grpPriority.Location = new System.Drawing.Point(2, 0);
			this.grpPriority.Name = "grpPriority";
			this.grpPriority.Size = new System.Drawing.Size(365, 40);
			this.grpPriority.TabIndex = 3;
			this.grpPriority.TabStop = false;
			this.grpPriority.Text = "Priority[]";
			this.grpPriority.Enter += new System.EventHandler(this.grpPriority_Enter);
			// 
			// rbtnPriAny
			// 
			this.rbtnPriAny.Checked = true;
			this.rbtnPriAny.Location = new System.Drawing.Point(13, 11);
			this.rbtnPriAny.Name = "rbtnPriAny";
			this.rbtnPriAny.Size = new System.Drawing.Size(80, 24);
			this.rbtnPriAny.TabIndex = 0;
			this.rbtnPriAny.TabStop = true;
			this.rbtnPriAny.Text = "Any[]";
			this.rbtnPriAny.UseVisualStyleBackColor = true;
			// 
			// rbtnPri3
			// 
			this.rbtnPri3.ImageKey = "MMPriority3.bmp";
			this.rbtnPri3.ImageList = this.imageList1;
			this.rbtnPri3.Location = new System.Drawing.Point(249, 10);
			this.rbtnPri3.Name = "rbtnPri3";
			this.rbtnPri3.Size = new System.Drawing.Size(37, 24);
			this.rbtnPri3.TabIndex = 3;
			this.rbtnPri3.UseVisualStyleBackColor = true;
			// 
			// rbtnPri2
			// 
			this.rbtnPri2.ImageKey = "MMPriority2.bmp";
			this.rbtnPri2.ImageList = this.imageList1;
			this.rbtnPri2.Location = new System.Drawing.Point(174, 10);
			this.rbtnPri2.Name = "rbtnPri2";
			this.rbtnPri2.Size = new System.Drawing.Size(37, 24);
			this.rbtnPri2.TabIndex = 2;
			this.rbtnPri2.UseVisualStyleBackColor = true;
			// 
			// rbtnPri1
			// 
			this.rbtnPri1.ImageKey = "MMPriority1.bmp";
			this.rbtnPri1.ImageList = this.imageList1;
			this.rbtnPri1.Location = new System.Drawing.Point(99, 10);
			this.rbtnPri1.Name = "rbtnPri1";
			this.rbtnPri1.Size = new System.Drawing.Size(37, 24);
			this.rbtnPri1.TabIndex = 1;
			this.rbtnPri1.UseVisualStyleBackColor = true;
			// 
			// filterUIPriority
			// 
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
			this.Controls.Add(this.grpPriority);
			this.Name = "filterUIPriority";
			this.Size = new System.Drawing.Size(369, 45);
			this.grpPriority.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.GroupBox grpPriority;
		private System.Windows.Forms.RadioButton rbtnPriAny;
		private System.Windows.Forms.RadioButton rbtnPri3;
		private System.Windows.Forms.RadioButton rbtnPri2;
		private System.Windows.Forms.RadioButton rbtnPri1;
	}
}
