/*
 * Window whose button click puts a fixed greeting in the name box.
 */
using System;
using System.Windows.Forms;

namespace CsApp
{
    /// <summary>
    /// The main window.
    /// </summary>
    public partial class Form1 : Form
    {
        public Form1()
        {
            // Creates the controls that the click handler uses.
            InitializeComponent();
        }

        private void btnHello_Click(object sender, EventArgs e)
        {
            txtName.Text = "Hello";
        }
    }
}
