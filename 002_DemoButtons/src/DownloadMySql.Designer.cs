namespace DemoButtons
{
    partial class DownloadMySQL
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
            this.button1 = new System.Windows.Forms.Button();
            this.messaggio = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(12, 12);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(105, 44);
            this.button1.TabIndex = 0;
            this.button1.Text = "Avvia Installazione";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // messaggio
            // 
            this.messaggio.AutoSize = true;
            this.messaggio.Location = new System.Drawing.Point(12, 68);
            this.messaggio.Name = "messaggio";
            this.messaggio.Size = new System.Drawing.Size(0, 13);
            this.messaggio.TabIndex = 1;
            // 
            // DownloadMySQL
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(795, 149);
            this.Controls.Add(this.messaggio);
            this.Controls.Add(this.button1);
            this.Name = "DownloadMySQL";
            this.Text = "DownloadMySQL";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label messaggio;
    }
}
