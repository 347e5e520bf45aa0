namespace Qualevia.Flex.ConfigurationManager
{
    partial class frmConfigMan
    {
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtBasisDirectory = new System.Windows.Forms.TextBox();
            this.txtPath2 = new System.Windows.Forms.TextBox();
            this.txtPath3 = new System.Windows.Forms.TextBox();
            this.txtPath4 = new System.Windows.Forms.TextBox();
            this.txtPath5 = new System.Windows.Forms.TextBox();
            this.txtName = new System.Windows.Forms.TextBox();
            this.lblName = new System.Windows.Forms.Label();
            this.lblPath1 = new System.Windows.Forms.Label();
            this.lblPath2 = new System.Windows.Forms.Label();
            this.lblPath3 = new System.Windows.Forms.Label();
            this.lblPath4 = new System.Windows.Forms.Label();
            this.lblPath5 = new System.Windows.Forms.Label();
            this.btnBrowse1 = new System.Windows.Forms.Button();
            this.btnBrowse2 = new System.Windows.Forms.Button();
            this.btnBrowse3 = new System.Windows.Forms.Button();
            this.btnBrowse4 = new System.Windows.Forms.Button();
            this.btnBrowse5 = new System.Windows.Forms.Button();
            this.lblDescription = new System.Windows.Forms.Label();
            this.txtDescription = new System.Windows.Forms.TextBox();
            this.selectableFlowLayoutPanel1 = new Qualevia.Flex.ConfigurationManager.ConfigurationsTileLayoutPanel();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.mnuItemNew = new System.Windows.Forms.ToolStripDropDownButton();
            this.mnuItemNewWithInstall = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuItemNewExisting = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuItemEdit = new System.Windows.Forms.ToolStripButton();
            this.mnuItemApply = new System.Windows.Forms.ToolStripButton();
            this.mnuItemSave = new System.Windows.Forms.ToolStripButton();
            this.mnuItemDelete = new System.Windows.Forms.ToolStripButton();
            this.mnuItemClose = new System.Windows.Forms.ToolStripButton();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.lblDetails = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer)).BeginInit();
            this.splitContainer.Panel1.SuspendLayout();
            this.splitContainer.Panel2.SuspendLayout();
            this.splitContainer.SuspendLayout();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuItemNew,
            this.mnuItemEdit,
            this.mnuItemApply,
            this.mnuItemSave,
            this.mnuItemDelete,
            this.mnuItemClose});
            this.toolStrip1.Location = new System.Drawing.Point(0, 0);
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.Size = new System.Drawing.Size(784, 25);
            this.toolStrip1.TabIndex = 0;
            this.toolStrip1.Text = "toolStrip1";
            // 
            // mnuItemNew
            // 
            this.mnuItemNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemNew.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuItemNewWithInstall,
            this.mnuItemNewExisting});
            this.mnuItemNew.Name = "mnuItemNew";
            this.mnuItemNew.Size = new System.Drawing.Size(44, 22);
            this.mnuItemNew.Text = "New";
            // 
            // mnuItemNewWithInstall
            // 
            this.mnuItemNewWithInstall.Name = "mnuItemNewWithInstall";
            this.mnuItemNewWithInstall.Size = new System.Drawing.Size(180, 22);
            this.mnuItemNewWithInstall.Text = "With install...";
            this.mnuItemNewWithInstall.Click += new System.EventHandler(this.mnuItemNewWithInstall_Click);
            // 
            // mnuItemNewExisting
            // 
            this.mnuItemNewExisting.Name = "mnuItemNewExisting";
            this.mnuItemNewExisting.Size = new System.Drawing.Size(180, 22);
            this.mnuItemNewExisting.Text = "Existing...";
            this.mnuItemNewExisting.Click += new System.EventHandler(this.mnuItemNewExisting_Click);
            // 
            // mnuItemEdit
            // 
            this.mnuItemEdit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemEdit.Name = "mnuItemEdit";
            this.mnuItemEdit.Size = new System.Drawing.Size(44, 22);
            this.mnuItemEdit.Text = "Edit";
            this.mnuItemEdit.Click += new System.EventHandler(this.mnuItemEdit_Click);
            // 
            // mnuItemApply
            // 
            this.mnuItemApply.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemApply.Enabled = false;
            this.mnuItemApply.Name = "mnuItemApply";
            this.mnuItemApply.Size = new System.Drawing.Size(44, 22);
            this.mnuItemApply.Text = "Apply";
            this.mnuItemApply.Click += new System.EventHandler(this.mnuItemApply_Click);
            // 
            // mnuItemSave
            // 
            this.mnuItemSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemSave.Name = "mnuItemSave";
            this.mnuItemSave.Size = new System.Drawing.Size(44, 22);
            this.mnuItemSave.Text = "Save";
            this.mnuItemSave.Click += new System.EventHandler(this.mnuItemSave_Click);
            // 
            // mnuItemDelete
            // 
            this.mnuItemDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemDelete.Name = "mnuItemDelete";
            this.mnuItemDelete.Size = new System.Drawing.Size(44, 22);
            this.mnuItemDelete.Text = "Delete";
            this.mnuItemDelete.Click += new System.EventHandler(this.mnuItemDelete_Click);
            // 
            // mnuItemClose
            // 
            this.mnuItemClose.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.mnuItemClose.Name = "mnuItemClose";
            this.mnuItemClose.Size = new System.Drawing.Size(44, 22);
            this.mnuItemClose.Text = "Close";
            this.mnuItemClose.Click += new System.EventHandler(this.mnuItemClose_Click);
            // 
            // splitContainer
            // 
            this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer.Location = new System.Drawing.Point(0, 25);
            this.splitContainer.Name = "splitContainer";
            // 
            // splitContainer.Panel1
            // 
            this.splitContainer.Panel1.Controls.Add(this.selectableFlowLayoutPanel1);
            // 
            // splitContainer.Panel2
            // 
            this.splitContainer.Panel2.Controls.Add(this.lblDetails);
            this.splitContainer.Panel2.Controls.Add(this.label1);
            this.splitContainer.Panel2.Controls.Add(this.lblName);
            this.splitContainer.Panel2.Controls.Add(this.txtName);
            this.splitContainer.Panel2.Controls.Add(this.lblDescription);
            this.splitContainer.Panel2.Controls.Add(this.txtDescription);
            this.splitContainer.Panel2.Controls.Add(this.lblPath1);
            this.splitContainer.Panel2.Controls.Add(this.txtBasisDirectory);
            this.splitContainer.Panel2.Controls.Add(this.btnBrowse1);
            this.splitContainer.Panel2.Controls.Add(this.lblPath2);
            this.splitContainer.Panel2.Controls.Add(this.txtPath2);
            this.splitContainer.Panel2.Controls.Add(this.btnBrowse2);
            this.splitContainer.Panel2.Controls.Add(this.lblPath3);
            this.splitContainer.Panel2.Controls.Add(this.txtPath3);
            this.splitContainer.Panel2.Controls.Add(this.btnBrowse3);
            this.splitContainer.Panel2.Controls.Add(this.lblPath4);
            this.splitContainer.Panel2.Controls.Add(this.txtPath4);
            this.splitContainer.Panel2.Controls.Add(this.btnBrowse4);
            this.splitContainer.Panel2.Controls.Add(this.lblPath5);
            this.splitContainer.Panel2.Controls.Add(this.txtPath5);
            this.splitContainer.Panel2.Controls.Add(this.btnBrowse5);
            this.splitContainer.Size = new System.Drawing.Size(784, 386);
            this.splitContainer.SplitterDistance = 250;
            this.splitContainer.TabIndex = 1;
            // 
            // selectableFlowLayoutPanel1
            // 
            this.selectableFlowLayoutPanel1.AutoScroll = true;
            this.selectableFlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.selectableFlowLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.selectableFlowLayoutPanel1.Name = "selectableFlowLayoutPanel1";
            this.selectableFlowLayoutPanel1.Size = new System.Drawing.Size(250, 386);
            this.selectableFlowLayoutPanel1.TabIndex = 0;
            this.selectableFlowLayoutPanel1.SelectedTileChanged += new System.EventHandler(this.selectableFlowLayoutPanel1_SelectedTileChanged);
            // 
            // lblDetails
            // 
            this.lblDetails.AutoSize = true;
            this.lblDetails.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblDetails.Location = new System.Drawing.Point(12, 9);
            this.lblDetails.Name = "lblDetails";
            this.lblDetails.Size = new System.Drawing.Size(80, 13);
            this.lblDetails.TabIndex = 1;
            this.lblDetails.Text = "Details";
            // 
            // label1
            // 
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label1.Location = new System.Drawing.Point(12, 30);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(502, 2);
            this.label1.TabIndex = 2;
            // 
            // lblName
            // 
            this.lblName.AutoSize = true;
            this.lblName.Location = new System.Drawing.Point(12, 47);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(80, 13);
            this.lblName.TabIndex = 3;
            this.lblName.Text = "Name:";
            // 
            // txtName
            // 
            this.txtName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtName.Location = new System.Drawing.Point(110, 44);
            this.txtName.Name = "txtName";
            this.txtName.ReadOnly = true;
            this.txtName.Size = new System.Drawing.Size(404, 20);
            this.txtName.TabIndex = 4;
            // 
            // lblDescription
            // 
            this.lblDescription.AutoSize = true;
            this.lblDescription.Location = new System.Drawing.Point(12, 73);
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new System.Drawing.Size(80, 13);
            this.lblDescription.TabIndex = 5;
            this.lblDescription.Text = "Description:";
            // 
            // txtDescription
            // 
            this.txtDescription.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtDescription.Location = new System.Drawing.Point(110, 70);
            this.txtDescription.Multiline = true;
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.ReadOnly = true;
            this.txtDescription.Size = new System.Drawing.Size(404, 46);
            this.txtDescription.TabIndex = 6;
            // 
            // lblPath1
            // 
            this.lblPath1.AutoSize = true;
            this.lblPath1.Location = new System.Drawing.Point(12, 128);
            this.lblPath1.Name = "lblPath1";
            this.lblPath1.Size = new System.Drawing.Size(80, 13);
            this.lblPath1.TabIndex = 7;
            this.lblPath1.Text = "Base directory:";
            // 
            // txtBasisDirectory
            // 
            this.txtBasisDirectory.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtBasisDirectory.Location = new System.Drawing.Point(110, 125);
            this.txtBasisDirectory.Name = "txtBasisDirectory";
            this.txtBasisDirectory.ReadOnly = true;
            this.txtBasisDirectory.Size = new System.Drawing.Size(368, 20);
            this.txtBasisDirectory.TabIndex = 8;
            // 
            // btnBrowse1
            // 
            this.btnBrowse1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowse1.Enabled = false;
            this.btnBrowse1.Location = new System.Drawing.Point(484, 124);
            this.btnBrowse1.Name = "btnBrowse1";
            this.btnBrowse1.Size = new System.Drawing.Size(30, 22);
            this.btnBrowse1.TabIndex = 9;
            this.btnBrowse1.Text = "...";
            this.btnBrowse1.UseVisualStyleBackColor = true;
            this.btnBrowse1.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lblPath2
            // 
            this.lblPath2.AutoSize = true;
            this.lblPath2.Location = new System.Drawing.Point(12, 157);
            this.lblPath2.Name = "lblPath2";
            this.lblPath2.Size = new System.Drawing.Size(80, 13);
            this.lblPath2.TabIndex = 10;
            this.lblPath2.Text = "Path 2:";
            // 
            // txtPath2
            // 
            this.txtPath2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtPath2.Location = new System.Drawing.Point(110, 154);
            this.txtPath2.Name = "txtPath2";
            this.txtPath2.ReadOnly = true;
            this.txtPath2.Size = new System.Drawing.Size(368, 20);
            this.txtPath2.TabIndex = 11;
            // 
            // btnBrowse2
            // 
            this.btnBrowse2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowse2.Enabled = false;
            this.btnBrowse2.Location = new System.Drawing.Point(484, 153);
            this.btnBrowse2.Name = "btnBrowse2";
            this.btnBrowse2.Size = new System.Drawing.Size(30, 22);
            this.btnBrowse2.TabIndex = 12;
            this.btnBrowse2.Text = "...";
            this.btnBrowse2.UseVisualStyleBackColor = true;
            this.btnBrowse2.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lblPath3
            // 
            this.lblPath3.AutoSize = true;
            this.lblPath3.Location = new System.Drawing.Point(12, 186);
            this.lblPath3.Name = "lblPath3";
            this.lblPath3.Size = new System.Drawing.Size(80, 13);
            this.lblPath3.TabIndex = 13;
            this.lblPath3.Text = "Path 3:";
            // 
            // txtPath3
            // 
            this.txtPath3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtPath3.Location = new System.Drawing.Point(110, 183);
            this.txtPath3.Name = "txtPath3";
            this.txtPath3.ReadOnly = true;
            this.txtPath3.Size = new System.Drawing.Size(368, 20);
            this.txtPath3.TabIndex = 14;
            // 
            // btnBrowse3
            // 
            this.btnBrowse3.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowse3.Enabled = false;
            this.btnBrowse3.Location = new System.Drawing.Point(484, 182);
            this.btnBrowse3.Name = "btnBrowse3";
            this.btnBrowse3.Size = new System.Drawing.Size(30, 22);
            this.btnBrowse3.TabIndex = 15;
            this.btnBrowse3.Text = "...";
            this.btnBrowse3.UseVisualStyleBackColor = true;
            this.btnBrowse3.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lblPath4
            // 
            this.lblPath4.AutoSize = true;
            this.lblPath4.Location = new System.Drawing.Point(12, 215);
            this.lblPath4.Name = "lblPath4";
            this.lblPath4.Size = new System.Drawing.Size(80, 13);
            this.lblPath4.TabIndex = 16;
            this.lblPath4.Text = "Path 4:";
            // 
            // txtPath4
            // 
            this.txtPath4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtPath4.Location = new System.Drawing.Point(110, 212);
            this.txtPath4.Name = "txtPath4";
            this.txtPath4.ReadOnly = true;
            this.txtPath4.Size = new System.Drawing.Size(368, 20);
            this.txtPath4.TabIndex = 17;
            // 
            // btnBrowse4
            // 
            this.btnBrowse4.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowse4.Enabled = false;
            this.btnBrowse4.Location = new System.Drawing.Point(484, 211);
            this.btnBrowse4.Name = "btnBrowse4";
            this.btnBrowse4.Size = new System.Drawing.Size(30, 22);
            this.btnBrowse4.TabIndex = 18;
            this.btnBrowse4.Text = "...";
            this.btnBrowse4.UseVisualStyleBackColor = true;
            this.btnBrowse4.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lblPath5
            // 
            this.lblPath5.AutoSize = true;
            this.lblPath5.Location = new System.Drawing.Point(12, 244);
            this.lblPath5.Name = "lblPath5";
            this.lblPath5.Size = new System.Drawing.Size(80, 13);
            this.lblPath5.TabIndex = 19;
            this.lblPath5.Text = "Path 5:";
            // 
            // txtPath5
            // 
            this.txtPath5.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtPath5.Location = new System.Drawing.Point(110, 241);
            this.txtPath5.Name = "txtPath5";
            this.txtPath5.ReadOnly = true;
            this.txtPath5.Size = new System.Drawing.Size(368, 20);
            this.txtPath5.TabIndex = 20;
            // 
            // btnBrowse5
            // 
            this.btnBrowse5.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowse5.Enabled = false;
            this.btnBrowse5.Location = new System.Drawing.Point(484, 240);
            this.btnBrowse5.Name = "btnBrowse5";
            this.btnBrowse5.Size = new System.Drawing.Size(30, 22);
            this.btnBrowse5.TabIndex = 21;
            this.btnBrowse5.Text = "...";
            this.btnBrowse5.UseVisualStyleBackColor = true;
            this.btnBrowse5.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // frmConfigMan
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(784, 411);
            this.Controls.Add(this.splitContainer);
            this.Controls.Add(this.toolStrip1);
            this.MinimumSize = new System.Drawing.Size(640, 360);
            this.Name = "frmConfigMan";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Configuration Manager";
            this.Load += new System.EventHandler(this.frmConfigMan_Load);
            this.splitContainer.Panel1.ResumeLayout(false);
            this.splitContainer.Panel2.ResumeLayout(false);
            this.splitContainer.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer)).EndInit();
            this.splitContainer.ResumeLayout(false);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
