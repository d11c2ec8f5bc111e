/*
 * Resizable dialog with a multiline, scrollable text box prefilled from the constructor argument.
 * OK and Cancel close it, and GetInput reads back the edited text.
 */
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using PgpPackets;

namespace PgpPackets {
	/// <summary>
	/// Dialog for entering free text.
	/// </summary>
	internal class TextInputForm : System.Windows.Forms.Form
	{
		private System.Windows.Forms.TextBox dataTextBox;
		private System.Windows.Forms.Button okButton;
		private System.Windows.Forms.Button cancelButton;
        


		public TextInputForm(string theData)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// Must follow InitializeComponent, which creates the text box this writes to.
			SetInput(theData);
		}
        
		#region Windows Form Designer

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.dataTextBox = new System.Windows.Forms.TextBox();
			this.okButton = new System.Windows.Forms.Button();
			this.cancelButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// dataTextBox
			// 
			this.dataTextBox.Anchor = ((System.Windows.Forms.AnchorStyles) (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right));
			this.dataTextBox.Location = new System.Drawing.Point(12, 12);
			this.dataTextBox.Multiline = true;
			this.dataTextBox.Name = "G";
			this.dataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.dataTextBox.Size = new System.Drawing.Size(518, 286);
			this.dataTextBox.TabIndex = 0;
			// 
			// okButton
			// 
			this.okButton.Anchor = ((System.Windows.Forms.AnchorStyles) ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okButton.Location = new System.Drawing.Point(374, 304);
			this.okButton.Name = "Y";
			this.okButton.Size = new System.Drawing.Size(75, 23);
			this.okButton.TabIndex = 1;
			this.okButton.Text = "Ok";
			// 
			// cancelButton
			// 
			this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles) ((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelButton.Location = new System.Drawing.Point(455, 304);
			this.cancelButton.Name = "e";
			this.cancelButton.Size = new System.Drawing.Size(75, 23);
			this.cancelButton.TabIndex = 2;
			this.cancelButton.Text = "Cancel";
			// 
			// TextInputForm
			// 
			this.ClientSize = new System.Drawing.Size(542, 339);
			this.Controls.Add(this.cancelButton);
			this.Controls.Add(this.okButton);
			this.Controls.Add(this.dataTextBox);
			this.Name = "nw";
			this.Text = "Enter Data";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
        
		#endregion
        

        
		/// <summary>
		/// Returns the current text whichever button closed the dialog.
		/// </summary>
		public string GetInput() {
			return this.dataTextBox.Text;
		}

		public void SetInput(string value) {
			this.dataTextBox.Text = value;
		}

	}

    
}
