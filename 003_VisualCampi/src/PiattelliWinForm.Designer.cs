namespace VisualCampi
{
    partial class PiattelliWinForm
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
            this.components = new System.ComponentModel.Container();
            this.aggiorna = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // aggiorna
            // 
            this.aggiorna.Enabled = true;
            this.aggiorna.Interval = 1000;
            this.aggiorna.Tick += new System.EventHandler(this.aggiorna_Tick);
            // 
            // PiattelliWinForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Black;
            this.ClientSize = new System.Drawing.Size(1024, 768);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "PiattelliWinForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Campi";
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.PiattelliWinForm_Paint);
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.Timer aggiorna;
    }
}
