namespace Qualevia.Flex.ConfigurationManager
{
    partial class frmAddConfig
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
            this.lblConfigMain = new System.Windows.Forms.Label();
            this.lblAddNew = new System.Windows.Forms.Label();
            this.btnAddNew = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.txtInstallPath = new System.Windows.Forms.TextBox();
            this.txtBasisDir = new System.Windows.Forms.TextBox();
            this.txtConfigName = new System.Windows.Forms.TextBox();
            this.txtDescription = new System.Windows.Forms.TextBox();
            this.btnInstallPath = new System.Windows.Forms.Button();
            this.btnBasisDir = new System.Windows.Forms.Button();
            this.lblInstallFile = new System.Windows.Forms.Label();
            this.lblBasisDir = new System.Windows.Forms.Label();
            this.lblName = new System.Windows.Forms.Label();
            this.lblDesc = new System.Windows.Forms.Label();
            this.lblNewConfig = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblConfigMain
            // 
            this.lblConfigMain.AutoSize = true;
            this.lblConfigMain.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblConfigMain.Location = new System.Drawing.Point(12, 9);
            this.lblConfigMain.Name = "lblConfigMain";
            this.lblConfigMain.Size = new System.Drawing.Size(80, 13);
            this.lblConfigMain.TabIndex = 0;
            this.lblConfigMain.Text = "Configuration Manager";
            // 
            // lblAddNew
            // 
            this.lblAddNew.AutoSize = true;
            this.lblAddNew.Location = new System.Drawing.Point(14, 32);
            this.lblAddNew.Name = "lblAddNew";
            this.lblAddNew.Size = new System.Drawing.Size(80, 13);
            this.lblAddNew.TabIndex = 1;
            this.lblAddNew.Text = "Add a configuration to the configuration manager.";
            // 
            // lblNewConfig
            // 
            this.lblNewConfig.AutoSize = true;
            this.lblNewConfig.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblNewConfig.Location = new System.Drawing.Point(12, 62);
            this.lblNewConfig.Name = "lblNewConfig";
            this.lblNewConfig.Size = new System.Drawing.Size(80, 13);
            this.lblNewConfig.TabIndex = 2;
            this.lblNewConfig.Text = "New configuration";
            // 
            // lblName
            // 
            this.lblName.AutoSize = true;
            this.lblName.Location = new System.Drawing.Point(14, 91);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(80, 13);
            this.lblName.TabIndex = 3;
            this.lblName.Text = "Name:";
            // 
            // txtConfigName
            // 
            this.txtConfigName.Location = new System.Drawing.Point(120, 88);
            this.txtConfigName.Name = "txtConfigName";
            this.txtConfigName.Size = new System.Drawing.Size(320, 20);
            this.txtConfigName.TabIndex = 4;
            // 
            // lblDesc
            // 
            this.lblDesc.AutoSize = true;
            this.lblDesc.Location = new System.Drawing.Point(14, 117);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(80, 13);
            this.lblDesc.TabIndex = 5;
            this.lblDesc.Text = "Description:";
            // 
            // txtDescription
            // 
            this.txtDescription.Location = new System.Drawing.Point(120, 114);
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.Size = new System.Drawing.Size(320, 20);
            this.txtDescription.TabIndex = 6;
            // 
            // lblBasisDir
            // 
            this.lblBasisDir.AutoSize = true;
            this.lblBasisDir.Location = new System.Drawing.Point(14, 143);
            this.lblBasisDir.Name = "lblBasisDir";
            this.lblBasisDir.Size = new System.Drawing.Size(80, 13);
            this.lblBasisDir.TabIndex = 7;
            this.lblBasisDir.Text = "Base directory:";
            // 
            // txtBasisDir
            // 
            this.txtBasisDir.Location = new System.Drawing.Point(120, 140);
            this.txtBasisDir.Name = "txtBasisDir";
            this.txtBasisDir.Size = new System.Drawing.Size(284, 20);
            this.txtBasisDir.TabIndex = 8;
            // 
            // btnBasisDir
            // 
            this.btnBasisDir.Location = new System.Drawing.Point(410, 139);
            this.btnBasisDir.Name = "btnBasisDir";
            this.btnBasisDir.Size = new System.Drawing.Size(30, 22);
            this.btnBasisDir.TabIndex = 9;
            this.btnBasisDir.Text = "...";
            this.btnBasisDir.UseVisualStyleBackColor = true;
            this.btnBasisDir.Click += new System.EventHandler(this.btnBasisDir_Click);
            // 
            // lblInstallFile
            // 
            this.lblInstallFile.AutoSize = true;
            this.lblInstallFile.Location = new System.Drawing.Point(14, 169);
            this.lblInstallFile.Name = "lblInstallFile";
            this.lblInstallFile.Size = new System.Drawing.Size(80, 13);
            this.lblInstallFile.TabIndex = 10;
            this.lblInstallFile.Text = "Install file:";
            // 
            // txtInstallPath
            // 
            this.txtInstallPath.Location = new System.Drawing.Point(120, 166);
            this.txtInstallPath.Name = "txtInstallPath";
            this.txtInstallPath.Size = new System.Drawing.Size(284, 20);
            this.txtInstallPath.TabIndex = 11;
            // 
            // btnInstallPath
            // 
            this.btnInstallPath.Location = new System.Drawing.Point(410, 165);
            this.btnInstallPath.Name = "btnInstallPath";
            this.btnInstallPath.Size = new System.Drawing.Size(30, 22);
            this.btnInstallPath.TabIndex = 12;
            this.btnInstallPath.Text = "...";
            this.btnInstallPath.UseVisualStyleBackColor = true;
            this.btnInstallPath.Click += new System.EventHandler(this.btnInstallPath_Click);
            // 
            // btnAddNew
            // 
            this.btnAddNew.Location = new System.Drawing.Point(274, 210);
            this.btnAddNew.Name = "btnAddNew";
            this.btnAddNew.Size = new System.Drawing.Size(80, 25);
            this.btnAddNew.TabIndex = 13;
            this.btnAddNew.Text = "Add New";
            this.btnAddNew.UseVisualStyleBackColor = true;
            this.btnAddNew.Click += new System.EventHandler(this.btnAddNew_Click);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(360, 210);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(80, 25);
            this.btnClose.TabIndex = 14;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            // 
            // frmAddConfig
            // 
            this.AcceptButton = this.btnAddNew;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(454, 247);
            this.Controls.Add(this.lblNewConfig);
            this.Controls.Add(this.lblDesc);
            this.Controls.Add(this.lblName);
            this.Controls.Add(this.lblBasisDir);
            this.Controls.Add(this.lblInstallFile);
            this.Controls.Add(this.btnBasisDir);
            this.Controls.Add(this.btnInstallPath);
            this.Controls.Add(this.txtDescription);
            this.Controls.Add(this.txtConfigName);
            this.Controls.Add(this.txtBasisDir);
            this.Controls.Add(this.txtInstallPath);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.btnAddNew);
            this.Controls.Add(this.lblAddNew);
            this.Controls.Add(this.lblConfigMain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmAddConfig";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "New Configuration";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
