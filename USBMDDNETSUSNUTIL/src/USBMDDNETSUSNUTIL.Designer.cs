namespace USBMDDNETSUSNUTIL
{
    partial class USBMDDNETSUSNUTIL
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(USBMDDNETSUSNUTIL));
            this.StatusDelegateCheckBox = new System.Windows.Forms.CheckBox();
            this.OpenDrawerButton = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.AddButton = new System.Windows.Forms.Button();
            this.RemoveButton = new System.Windows.Forms.Button();
            this.DrawerStatusButton = new System.Windows.Forms.Button();
            this.DrawerStatusTextBox = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.DeviceListBox = new System.Windows.Forms.ListBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // StatusDelegateCheckBox
            // 
            this.StatusDelegateCheckBox.AutoSize = true;
            this.StatusDelegateCheckBox.Location = new System.Drawing.Point(38, 224);
            this.StatusDelegateCheckBox.Name = "StatusDelegateCheckBox";
            this.StatusDelegateCheckBox.Size = new System.Drawing.Size(138, 17);
            this.StatusDelegateCheckBox.TabIndex = 27;
            this.StatusDelegateCheckBox.Text = "Enable Status Delegate";
            this.StatusDelegateCheckBox.UseVisualStyleBackColor = true;
            this.StatusDelegateCheckBox.CheckedChanged += new System.EventHandler(this.StatusDelegateCheckBox_CheckedChanged);
            // 
            // OpenDrawerButton
            // 
            this.OpenDrawerButton.Location = new System.Drawing.Point(21, 19);
            this.OpenDrawerButton.Name = "OpenDrawerButton";
            this.OpenDrawerButton.Size = new System.Drawing.Size(96, 27);
            this.OpenDrawerButton.TabIndex = 4;
            this.OpenDrawerButton.Text = "Open Drawer";
            this.OpenDrawerButton.UseVisualStyleBackColor = true;
            this.OpenDrawerButton.Click += new System.EventHandler(this.OpenDrawerButton_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(26, 255);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(98, 12);
            this.label3.TabIndex = 25;
            this.label3.Text = "MDDNETSUSN v1.00";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(124, 12);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(40, 13);
            this.label2.TabIndex = 24;
            this.label2.Text = "HID ID";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(23, 12);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(66, 13);
            this.label1.TabIndex = 23;
            this.label1.Text = "USB Device";
            // 
            // AddButton
            // 
            this.AddButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.AddButton.Location = new System.Drawing.Point(189, 33);
            this.AddButton.Name = "AddButton";
            this.AddButton.Size = new System.Drawing.Size(75, 27);
            this.AddButton.TabIndex = 21;
            this.AddButton.Text = "ADD";
            this.AddButton.UseVisualStyleBackColor = true;
            this.AddButton.Click += new System.EventHandler(this.AddButton_Click);
            // 
            // RemoveButton
            // 
            this.RemoveButton.Location = new System.Drawing.Point(189, 72);
            this.RemoveButton.Name = "RemoveButton";
            this.RemoveButton.Size = new System.Drawing.Size(75, 27);
            this.RemoveButton.TabIndex = 22;
            this.RemoveButton.Text = "REMOVE";
            this.RemoveButton.UseVisualStyleBackColor = true;
            this.RemoveButton.Click += new System.EventHandler(this.RemoveButton_Click);
            // 
            // DrawerStatusButton
            // 
            this.DrawerStatusButton.Location = new System.Drawing.Point(21, 55);
            this.DrawerStatusButton.Name = "DrawerStatusButton";
            this.DrawerStatusButton.Size = new System.Drawing.Size(96, 27);
            this.DrawerStatusButton.TabIndex = 4;
            this.DrawerStatusButton.Text = "Drawer Status";
            this.DrawerStatusButton.UseVisualStyleBackColor = true;
            this.DrawerStatusButton.Click += new System.EventHandler(this.DrawerStatusButton_Click);
            // 
            // DrawerStatusTextBox
            // 
            this.DrawerStatusTextBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.DrawerStatusTextBox.Location = new System.Drawing.Point(129, 57);
            this.DrawerStatusTextBox.Name = "DrawerStatusTextBox";
            this.DrawerStatusTextBox.Size = new System.Drawing.Size(101, 24);
            this.DrawerStatusTextBox.TabIndex = 5;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(128, 42);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(74, 13);
            this.label4.TabIndex = 6;
            this.label4.Text = "Drawer Status";
            // 
            // DeviceListBox
            // 
            this.DeviceListBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.DeviceListBox.FormattingEnabled = true;
            this.DeviceListBox.ItemHeight = 15;
            this.DeviceListBox.Location = new System.Drawing.Point(22, 28);
            this.DeviceListBox.Name = "DeviceListBox";
            this.DeviceListBox.Size = new System.Drawing.Size(140, 79);
            this.DeviceListBox.TabIndex = 20;
            this.DeviceListBox.SelectedIndexChanged += new System.EventHandler(this.DeviceListBox_SelectedIndexChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.DrawerStatusTextBox);
            this.groupBox1.Controls.Add(this.DrawerStatusButton);
            this.groupBox1.Controls.Add(this.OpenDrawerButton);
            this.groupBox1.Location = new System.Drawing.Point(22, 121);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(249, 93);
            this.groupBox1.TabIndex = 19;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = " Selected Cash Drawer ";
            // 
            // pictureBox1
            // 
            this.pictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pictureBox1.Image = global::USBMDDNETSUSNUTIL.Properties.Resources.MDDNET_APGIMG;
            this.pictureBox1.Location = new System.Drawing.Point(196, 215);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(75, 39);
            this.pictureBox1.TabIndex = 28;
            this.pictureBox1.TabStop = false;
            // 
            // USBMDDNETSUSNUTIL
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(293, 280);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.StatusDelegateCheckBox);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.AddButton);
            this.Controls.Add(this.RemoveButton);
            this.Controls.Add(this.DeviceListBox);
            this.Controls.Add(this.groupBox1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "USBMDDNETSUSNUTIL";
            this.Text = "RENLAVIO USBMDDNETSUSN Utility";
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.CheckBox StatusDelegateCheckBox;
        private System.Windows.Forms.Button OpenDrawerButton;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button AddButton;
        private System.Windows.Forms.Button RemoveButton;
        private System.Windows.Forms.Button DrawerStatusButton;
        private System.Windows.Forms.TextBox DrawerStatusTextBox;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ListBox DeviceListBox;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.PictureBox pictureBox1;
    }
}
