namespace VisualCampi
{
    partial class help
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
            this.testo = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // testo
            // 
            this.testo.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.testo.ForeColor = System.Drawing.Color.White;
            this.testo.Location = new System.Drawing.Point(12, 12);
            this.testo.Name = "testo";
            this.testo.Size = new System.Drawing.Size(645, 190);
            this.testo.TabIndex = 0;
            this.testo.Text = "Intestazione campo / Intestazione gara: testo prima del numero del campo e prima della gara in ogni tabellone.\r\n" +
    "Colore campo, gara e tabellone: sfondo della barra del campo, della barra della gara e dei tiratori.\r\n" +
    "Colore piattelli 1 e piattelli 0: piattello colpito e piattello mancato.\r\n" +
    "Dimensione font campo e gara: le due barre. Dimensione font campi 1-3, 4-9, 10-16: le righe dei tiratori, secondo quanti campi mostra un monitor; numeri interi, ad esempio 24.\r\n" +
    "Salva registra le impostazioni; i tabelloni le usano quando si aprono.";
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.SpringGreen;
            this.button1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button1.Location = new System.Drawing.Point(16, 210);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(142, 37);
            this.button1.TabIndex = 1;
            this.button1.Text = "CHIUDI";
            this.button1.UseVisualStyleBackColor = false;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // help
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Blue;
            this.ClientSize = new System.Drawing.Size(669, 260);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.testo);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "help";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Aiuto";
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.Label testo;
        private System.Windows.Forms.Button button1;
    }
}
