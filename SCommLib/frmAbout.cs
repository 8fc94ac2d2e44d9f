using System.Drawing;
using System.Windows.Forms;

namespace SCommLib
{
	/// <summary>
	/// About box that SComm shows once, a second after it is made, while the file version's minor
	/// number is 0.
	/// </summary>
	public class frmAbout : Form
	{
		private Label lblAbout;

		private Button btnOK;

		public frmAbout()
		{
			lblAbout = new Label();
			lblAbout.Location = new Point(12, 12);
			lblAbout.Size = new Size(260, 40);
			lblAbout.Text = "SCommLib.SComm serial port component\nVersion " + SComm.DLLVer;
			btnOK = new Button();
			btnOK.Location = new Point(197, 60);
			btnOK.Text = "OK";
			btnOK.Click += delegate
			{
				Close();
			};
			Text = "About SComm";
			ClientSize = new Size(284, 95);
			Controls.Add(lblAbout);
			Controls.Add(btnOK);
			AcceptButton = btnOK;
		}
	}
}
