namespace VisualCampi
{
    partial class ImpostaCampi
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
            this.campo1 = new System.Windows.Forms.CheckBox();
            this.campo2 = new System.Windows.Forms.CheckBox();
            this.campo3 = new System.Windows.Forms.CheckBox();
            this.campo4 = new System.Windows.Forms.CheckBox();
            this.campo5 = new System.Windows.Forms.CheckBox();
            this.campo6 = new System.Windows.Forms.CheckBox();
            this.campo7 = new System.Windows.Forms.CheckBox();
            this.campo8 = new System.Windows.Forms.CheckBox();
            this.campo9 = new System.Windows.Forms.CheckBox();
            this.campo10 = new System.Windows.Forms.CheckBox();
            this.campo11 = new System.Windows.Forms.CheckBox();
            this.campo12 = new System.Windows.Forms.CheckBox();
            this.campo13 = new System.Windows.Forms.CheckBox();
            this.campo14 = new System.Windows.Forms.CheckBox();
            this.campo15 = new System.Windows.Forms.CheckBox();
            this.campo16 = new System.Windows.Forms.CheckBox();
            this.button1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.testatamonitor = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // campo1
            // 
            this.campo1.AutoSize = true;
            this.campo1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo1.ForeColor = System.Drawing.Color.White;
            this.campo1.Location = new System.Drawing.Point(15, 76);
            this.campo1.Name = "campo1";
            this.campo1.Size = new System.Drawing.Size(33, 17);
            this.campo1.TabIndex = 0;
            this.campo1.Text = "1";
            this.campo1.UseVisualStyleBackColor = true;
            // 
            // campo2
            // 
            this.campo2.AutoSize = true;
            this.campo2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo2.ForeColor = System.Drawing.Color.White;
            this.campo2.Location = new System.Drawing.Point(54, 76);
            this.campo2.Name = "campo2";
            this.campo2.Size = new System.Drawing.Size(33, 17);
            this.campo2.TabIndex = 1;
            this.campo2.Text = "2";
            this.campo2.UseVisualStyleBackColor = true;
            // 
            // campo3
            // 
            this.campo3.AutoSize = true;
            this.campo3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo3.ForeColor = System.Drawing.Color.White;
            this.campo3.Location = new System.Drawing.Point(93, 76);
            this.campo3.Name = "campo3";
            this.campo3.Size = new System.Drawing.Size(33, 17);
            this.campo3.TabIndex = 2;
            this.campo3.Text = "2";
            this.campo3.UseVisualStyleBackColor = true;
            // 
            // campo4
            // 
            this.campo4.AutoSize = true;
            this.campo4.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo4.ForeColor = System.Drawing.Color.White;
            this.campo4.Location = new System.Drawing.Point(132, 76);
            this.campo4.Name = "campo4";
            this.campo4.Size = new System.Drawing.Size(33, 17);
            this.campo4.TabIndex = 3;
            this.campo4.Text = "2";
            this.campo4.UseVisualStyleBackColor = true;
            // 
            // campo5
            // 
            this.campo5.AutoSize = true;
            this.campo5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo5.ForeColor = System.Drawing.Color.White;
            this.campo5.Location = new System.Drawing.Point(171, 76);
            this.campo5.Name = "campo5";
            this.campo5.Size = new System.Drawing.Size(33, 17);
            this.campo5.TabIndex = 4;
            this.campo5.Text = "2";
            this.campo5.UseVisualStyleBackColor = true;
            // 
            // campo6
            // 
            this.campo6.AutoSize = true;
            this.campo6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo6.ForeColor = System.Drawing.Color.White;
            this.campo6.Location = new System.Drawing.Point(210, 76);
            this.campo6.Name = "campo6";
            this.campo6.Size = new System.Drawing.Size(33, 17);
            this.campo6.TabIndex = 5;
            this.campo6.Text = "2";
            this.campo6.UseVisualStyleBackColor = true;
            // 
            // campo7
            // 
            this.campo7.AutoSize = true;
            this.campo7.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo7.ForeColor = System.Drawing.Color.White;
            this.campo7.Location = new System.Drawing.Point(249, 76);
            this.campo7.Name = "campo7";
            this.campo7.Size = new System.Drawing.Size(33, 17);
            this.campo7.TabIndex = 6;
            this.campo7.Text = "2";
            this.campo7.UseVisualStyleBackColor = true;
            // 
            // campo8
            // 
            this.campo8.AutoSize = true;
            this.campo8.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo8.ForeColor = System.Drawing.Color.White;
            this.campo8.Location = new System.Drawing.Point(288, 76);
            this.campo8.Name = "campo8";
            this.campo8.Size = new System.Drawing.Size(33, 17);
            this.campo8.TabIndex = 7;
            this.campo8.Text = "2";
            this.campo8.UseVisualStyleBackColor = true;
            // 
            // campo9
            // 
            this.campo9.AutoSize = true;
            this.campo9.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo9.ForeColor = System.Drawing.Color.White;
            this.campo9.Location = new System.Drawing.Point(327, 76);
            this.campo9.Name = "campo9";
            this.campo9.Size = new System.Drawing.Size(33, 17);
            this.campo9.TabIndex = 8;
            this.campo9.Text = "2";
            this.campo9.UseVisualStyleBackColor = true;
            // 
            // campo10
            // 
            this.campo10.AutoSize = true;
            this.campo10.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo10.ForeColor = System.Drawing.Color.White;
            this.campo10.Location = new System.Drawing.Point(366, 76);
            this.campo10.Name = "campo10";
            this.campo10.Size = new System.Drawing.Size(33, 17);
            this.campo10.TabIndex = 9;
            this.campo10.Text = "2";
            this.campo10.UseVisualStyleBackColor = true;
            // 
            // campo11
            // 
            this.campo11.AutoSize = true;
            this.campo11.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo11.ForeColor = System.Drawing.Color.White;
            this.campo11.Location = new System.Drawing.Point(405, 76);
            this.campo11.Name = "campo11";
            this.campo11.Size = new System.Drawing.Size(33, 17);
            this.campo11.TabIndex = 10;
            this.campo11.Text = "2";
            this.campo11.UseVisualStyleBackColor = true;
            // 
            // campo12
            // 
            this.campo12.AutoSize = true;
            this.campo12.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo12.ForeColor = System.Drawing.Color.White;
            this.campo12.Location = new System.Drawing.Point(444, 76);
            this.campo12.Name = "campo12";
            this.campo12.Size = new System.Drawing.Size(33, 17);
            this.campo12.TabIndex = 11;
            this.campo12.Text = "2";
            this.campo12.UseVisualStyleBackColor = true;
            // 
            // campo13
            // 
            this.campo13.AutoSize = true;
            this.campo13.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo13.ForeColor = System.Drawing.Color.White;
            this.campo13.Location = new System.Drawing.Point(483, 76);
            this.campo13.Name = "campo13";
            this.campo13.Size = new System.Drawing.Size(33, 17);
            this.campo13.TabIndex = 12;
            this.campo13.Text = "2";
            this.campo13.UseVisualStyleBackColor = true;
            // 
            // campo14
            // 
            this.campo14.AutoSize = true;
            this.campo14.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo14.ForeColor = System.Drawing.Color.White;
            this.campo14.Location = new System.Drawing.Point(522, 76);
            this.campo14.Name = "campo14";
            this.campo14.Size = new System.Drawing.Size(33, 17);
            this.campo14.TabIndex = 13;
            this.campo14.Text = "2";
            this.campo14.UseVisualStyleBackColor = true;
            // 
            // campo15
            // 
            this.campo15.AutoSize = true;
            this.campo15.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo15.ForeColor = System.Drawing.Color.White;
            this.campo15.Location = new System.Drawing.Point(561, 76);
            this.campo15.Name = "campo15";
            this.campo15.Size = new System.Drawing.Size(33, 17);
            this.campo15.TabIndex = 14;
            this.campo15.Text = "2";
            this.campo15.UseVisualStyleBackColor = true;
            // 
            // campo16
            // 
            this.campo16.AutoSize = true;
            this.campo16.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.campo16.ForeColor = System.Drawing.Color.White;
            this.campo16.Location = new System.Drawing.Point(600, 76);
            this.campo16.Name = "campo16";
            this.campo16.Size = new System.Drawing.Size(33, 17);
            this.campo16.TabIndex = 15;
            this.campo16.Text = "2";
            this.campo16.UseVisualStyleBackColor = true;
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.SpringGreen;
            this.button1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button1.Location = new System.Drawing.Point(16, 169);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(142, 37);
            this.button1.TabIndex = 16;
            this.button1.Text = "Salva";
            this.button1.UseVisualStyleBackColor = false;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.ForeColor = System.Drawing.Color.White;
            this.label1.Location = new System.Drawing.Point(12, 22);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(57, 20);
            this.label1.TabIndex = 17;
            this.label1.Text = "label1";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.ForeColor = System.Drawing.Color.White;
            this.label2.Location = new System.Drawing.Point(12, 124);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(135, 20);
            this.label2.TabIndex = 18;
            this.label2.Text = "Testata Monitor";
            // 
            // testatamonitor
            // 
            this.testatamonitor.Location = new System.Drawing.Point(153, 126);
            this.testatamonitor.Name = "testatamonitor";
            this.testatamonitor.Size = new System.Drawing.Size(480, 20);
            this.testatamonitor.TabIndex = 19;
            // 
            // ImpostaCampi
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Blue;
            this.ClientSize = new System.Drawing.Size(669, 218);
            this.Controls.Add(this.testatamonitor);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.campo16);
            this.Controls.Add(this.campo15);
            this.Controls.Add(this.campo14);
            this.Controls.Add(this.campo13);
            this.Controls.Add(this.campo12);
            this.Controls.Add(this.campo11);
            this.Controls.Add(this.campo10);
            this.Controls.Add(this.campo9);
            this.Controls.Add(this.campo8);
            this.Controls.Add(this.campo7);
            this.Controls.Add(this.campo6);
            this.Controls.Add(this.campo5);
            this.Controls.Add(this.campo4);
            this.Controls.Add(this.campo3);
            this.Controls.Add(this.campo2);
            this.Controls.Add(this.campo1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ImpostaCampi";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Impostazioni Monitor";
            this.Load += new System.EventHandler(this.ImpostaCampi_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.CheckBox campo1;
        private System.Windows.Forms.CheckBox campo2;
        private System.Windows.Forms.CheckBox campo3;
        private System.Windows.Forms.CheckBox campo4;
        private System.Windows.Forms.CheckBox campo5;
        private System.Windows.Forms.CheckBox campo6;
        private System.Windows.Forms.CheckBox campo7;
        private System.Windows.Forms.CheckBox campo8;
        private System.Windows.Forms.CheckBox campo9;
        private System.Windows.Forms.CheckBox campo10;
        private System.Windows.Forms.CheckBox campo11;
        private System.Windows.Forms.CheckBox campo12;
        private System.Windows.Forms.CheckBox campo13;
        private System.Windows.Forms.CheckBox campo14;
        private System.Windows.Forms.CheckBox campo15;
        private System.Windows.Forms.CheckBox campo16;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox testatamonitor;
    }
}
