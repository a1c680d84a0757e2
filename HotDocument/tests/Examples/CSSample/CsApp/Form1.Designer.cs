namespace CsApp
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            this.btnHello = new System.Windows.Forms.Button();
            this.txtName = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            //
            // btnHello
            //
            this.btnHello.Location = new System.Drawing.Point(12, 40);
            this.btnHello.Name = "btnHello";
            this.btnHello.Size = new System.Drawing.Size(75, 23);
            this.btnHello.TabIndex = 1;
            this.btnHello.Text = "Hello";
            this.btnHello.Click += new System.EventHandler(this.btnHello_Click);
            //
            // txtName
            //
            this.txtName.Location = new System.Drawing.Point(12, 12);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(160, 19);
            this.txtName.TabIndex = 0;
            //
            // Form1
            //
            this.ClientSize = new System.Drawing.Size(284, 80);
            this.Controls.Add(this.txtName);
            this.Controls.Add(this.btnHello);
            this.Name = "Form1";
            this.Text = "Form1";
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button btnHello;
        private System.Windows.Forms.TextBox txtName;
    }
}
