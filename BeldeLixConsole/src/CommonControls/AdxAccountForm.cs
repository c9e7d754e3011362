/*
 * A dialog that edits the admin daemon account of a Serveur. The constructor fills the labels from
 * the text resources and the fields from the server, showing the password decrypted. OK checks
 * that port and user are filled and writes them, with the crypted password, into the server. It
 * then opens and closes an AdxAdmin connection and maps the reply to a result line with an icon.
 * Only CST_RESPONSE_OK closes the dialog; any other reply keeps it open for another try, while the
 * server keeps the values typed.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;

namespace BeldeLix.Console.CommonControls
{
	/// <summary>
	/// Account dialog of an admin daemon host: port, user and password. OK tries the account on
	/// the host and closes only when the connection answers; the given server then holds the new
	/// port, user and password (in its CRYPT: form).
	/// </summary>
	public class AdxAccountForm : System.Windows.Forms.Form
	{
		protected Config _cfgConfig;
		protected IText _txtHelper;
		/// <summary>
		/// The server is edited in place, so the caller sees the typed values after the dialog,
		/// whatever the result.
		/// </summary>
		protected Serveur _srvAdxAdmin;

		protected System.Windows.Forms.Panel panel1;
		protected System.Windows.Forms.Label titleLabel;
		protected System.Windows.Forms.Label descriptionLabel;
		protected System.Windows.Forms.Label serverLabel;
		protected System.Windows.Forms.Label adminLabel;
		protected System.Windows.Forms.TextBox portTextBox;
		protected System.Windows.Forms.Label accountlabel;
		protected System.Windows.Forms.TextBox userTextBox;
		protected System.Windows.Forms.Label pwdLabel;
		protected System.Windows.Forms.TextBox pwdTextBox;
		protected System.Windows.Forms.CheckBox savePwdCheckBox;
		protected System.Windows.Forms.Label resultLabel;
		protected System.Windows.Forms.Button btOk;
		protected System.Windows.Forms.Button btCancel;

		public AdxAccountForm(Serveur pServeur, Config pConfig) : this(pServeur, false, pConfig)
		{
		}

		/// <summary>
		/// pbSave shows the choice to keep the password with the account (BSavePwd).
		/// </summary>
		public AdxAccountForm(Serveur pServeur, bool pbSave, Config pConfig)
		{
			_srvAdxAdmin = pServeur;
			_cfgConfig = pConfig;
			_txtHelper = RessourceHelper.getText(pConfig);
			InitializeComponent();

			Icon = (Icon) RessourceHelper.getResource(ResourceTypes.ICON, "beldelix.ico", _cfgConfig);
			panel1.BackgroundImage = (Image) RessourceHelper.getResource(ResourceTypes.IMAGE, "account.jpg", _cfgConfig);
			Text = _txtHelper.getText("titAdxLogin");
			titleLabel.Text = _txtHelper.getText("lblAdxLogin");
			descriptionLabel.Text = "";
			serverLabel.Text = _txtHelper.getText("lblServerName") + " : " + pServeur.getHostName();
			adminLabel.Text = _txtHelper.getText("hdrPort");
			accountlabel.Text = _txtHelper.getText("lblAdxUser");
			pwdLabel.Text = _txtHelper.getText("lblPwd");
			savePwdCheckBox.Text = _txtHelper.getText("lblSavePwd");
			// The box is hidden unless pbSave is set; BSavePwd then reads its default unchecked
			// state.
			savePwdCheckBox.Visible = pbSave;
			btOk.Text = _txtHelper.getText("btnOk");
			btCancel.Text = _txtHelper.getText("btnCancel");
			resultLabel.Text = "";

			portTextBox.Text = pServeur.getPort();
			userTextBox.Text = pServeur.getUser();
			// The stored form is decrypted for the masked box; btOk_Click crypts it again before
			// storing.
			pwdTextBox.Text = AdxServeur.decryptPasswd(pServeur.getPwd());
		}

		private void InitializeComponent()
		{
			this.panel1 = new System.Windows.Forms.Panel();
			this.titleLabel = new System.Windows.Forms.Label();
			this.descriptionLabel = new System.Windows.Forms.Label();
			this.serverLabel = new System.Windows.Forms.Label();
			this.adminLabel = new System.Windows.Forms.Label();
			this.portTextBox = new System.Windows.Forms.TextBox();
			this.accountlabel = new System.Windows.Forms.Label();
			this.userTextBox = new System.Windows.Forms.TextBox();
			this.pwdLabel = new System.Windows.Forms.Label();
			this.pwdTextBox = new System.Windows.Forms.TextBox();
			this.savePwdCheckBox = new System.Windows.Forms.CheckBox();
			this.resultLabel = new System.Windows.Forms.Label();
			this.btOk = new System.Windows.Forms.Button();
			this.btCancel = new System.Windows.Forms.Button();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.Color.FromArgb(50, 48, 53);
			this.panel1.Controls.Add(this.descriptionLabel);
			this.panel1.Controls.Add(this.titleLabel);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(400, 64);
			// 
			// titleLabel
			// 
			this.titleLabel.BackColor = System.Drawing.Color.Transparent;
			this.titleLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
			this.titleLabel.ForeColor = System.Drawing.Color.White;
			this.titleLabel.Location = new System.Drawing.Point(16, 10);
			this.titleLabel.Name = "titleLabel";
			this.titleLabel.Size = new System.Drawing.Size(370, 18);
			// 
			// descriptionLabel
			// 
			this.descriptionLabel.BackColor = System.Drawing.Color.Transparent;
			this.descriptionLabel.ForeColor = System.Drawing.Color.White;
			this.descriptionLabel.Location = new System.Drawing.Point(16, 30);
			this.descriptionLabel.Name = "descriptionLabel";
			this.descriptionLabel.Size = new System.Drawing.Size(370, 30);
			// 
			// serverLabel
			// 
			this.serverLabel.Location = new System.Drawing.Point(16, 76);
			this.serverLabel.Name = "serverLabel";
			this.serverLabel.Size = new System.Drawing.Size(370, 18);
			// 
			// adminLabel, portTextBox
			// 
			this.adminLabel.Location = new System.Drawing.Point(16, 104);
			this.adminLabel.Name = "adminLabel";
			this.adminLabel.Size = new System.Drawing.Size(120, 18);
			this.portTextBox.Location = new System.Drawing.Point(140, 102);
			this.portTextBox.Name = "portTextBox";
			this.portTextBox.Size = new System.Drawing.Size(80, 20);
			this.portTextBox.TabIndex = 0;
			// 
			// accountlabel, userTextBox
			// 
			this.accountlabel.Location = new System.Drawing.Point(16, 132);
			this.accountlabel.Name = "accountlabel";
			this.accountlabel.Size = new System.Drawing.Size(120, 18);
			this.userTextBox.Location = new System.Drawing.Point(140, 130);
			this.userTextBox.Name = "userTextBox";
			this.userTextBox.Size = new System.Drawing.Size(240, 20);
			this.userTextBox.TabIndex = 1;
			// 
			// pwdLabel, pwdTextBox
			// 
			this.pwdLabel.Location = new System.Drawing.Point(16, 160);
			this.pwdLabel.Name = "pwdLabel";
			this.pwdLabel.Size = new System.Drawing.Size(120, 18);
			this.pwdTextBox.Location = new System.Drawing.Point(140, 158);
			this.pwdTextBox.Name = "pwdTextBox";
			this.pwdTextBox.PasswordChar = '*';
			this.pwdTextBox.Size = new System.Drawing.Size(240, 20);
			this.pwdTextBox.TabIndex = 2;
			// 
			// savePwdCheckBox
			// 
			this.savePwdCheckBox.Location = new System.Drawing.Point(140, 184);
			this.savePwdCheckBox.Name = "savePwdCheckBox";
			this.savePwdCheckBox.Size = new System.Drawing.Size(240, 20);
			this.savePwdCheckBox.TabIndex = 3;
			// 
			// resultLabel
			// 
			this.resultLabel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.resultLabel.Location = new System.Drawing.Point(16, 210);
			this.resultLabel.Name = "resultLabel";
			this.resultLabel.Size = new System.Drawing.Size(370, 36);
			this.resultLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// btOk
			// 
			this.btOk.Location = new System.Drawing.Point(220, 254);
			this.btOk.Name = "btOk";
			this.btOk.Size = new System.Drawing.Size(80, 24);
			this.btOk.TabIndex = 4;
			this.btOk.Click += new System.EventHandler(this.btOk_Click);
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.Location = new System.Drawing.Point(306, 254);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 24);
			this.btCancel.TabIndex = 5;
			// 
			// AdxAccountForm
			// 
			this.AcceptButton = this.btOk;
			this.CancelButton = this.btCancel;
			this.ClientSize = new System.Drawing.Size(400, 290);
			this.Controls.Add(this.btCancel);
			this.Controls.Add(this.btOk);
			this.Controls.Add(this.resultLabel);
			this.Controls.Add(this.savePwdCheckBox);
			this.Controls.Add(this.pwdTextBox);
			this.Controls.Add(this.pwdLabel);
			this.Controls.Add(this.userTextBox);
			this.Controls.Add(this.accountlabel);
			this.Controls.Add(this.portTextBox);
			this.Controls.Add(this.adminLabel);
			this.Controls.Add(this.serverLabel);
			this.Controls.Add(this.panel1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "AdxAccountForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		public string Title
		{
			get { return titleLabel.Text; }
			set { titleLabel.Text = value; }
		}

		public string Description
		{
			get { return descriptionLabel.Text; }
			set { descriptionLabel.Text = value; }
		}

		/// <summary>
		/// The user chose to keep the password with the saved account.
		/// </summary>
		public bool BSavePwd
		{
			get { return savePwdCheckBox.Checked; }
		}

		/// <summary>
		/// Tries the account on the host; the dialog closes with OK only when it answers.
		/// </summary>
		protected virtual void btOk_Click(object sender, System.EventArgs e)
		{
			// A port of only spaces counts as empty; the port is not checked to be a number.
			if (portTextBox.Text.Trim() == "")
			{
				MessageBox.Show(_txtHelper.getText("errPortRequired"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			if (userTextBox.Text.Trim() == "")
			{
				MessageBox.Show(_txtHelper.getText("errUserNameRequire"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			// The server is updated before the test so AdxAdmin connects with the new values; they
			// stay even if the test fails.
			_srvAdxAdmin.setPort(portTextBox.Text.Trim());
			_srvAdxAdmin.setUser(userTextBox.Text.Trim());
			// Unlike port and user, the password is not trimmed.
			_srvAdxAdmin.setPwd(AdxServeur.cryptPasswd(pwdTextBox.Text));

			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
			string strRetour;
			try
			{
				AdxAdmin adxAdmin = new AdxAdmin(_srvAdxAdmin, _cfgConfig);
				strRetour = adxAdmin.connect();
				// Only reached when connect does not throw.
				adxAdmin.close();
			}
			catch (Exception ex)
			{
				_cfgConfig.MODULETRACE.error(ex);
				// The exception becomes a reply string. None of the case labels below contains " -
				// ", so in the error branch it reaches the default case and its message is shown.
				strRetour = CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW - " + ex.Message;
			}
			// Reached on both paths, because the catch does not rethrow.
			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow;

			if (strRetour == AdxServeur.CST_RESPONSE_OK)
			{
				resultLabel.Image = ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "check16.ico", _cfgConfig)).ToBitmap();
				resultLabel.Text = _txtHelper.getText("msgTitConnectOk");
				// Setting DialogResult on a modal form closes it; the error branch leaves the
				// dialog open.
				DialogResult = DialogResult.OK;
			}
			else
			{
				resultLabel.Image = ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "error16.ico", _cfgConfig)).ToBitmap();
				switch (strRetour)
				{
					// Both codes show the same message.
					case "ERR_CANT_OPEN_SERVER":
					case "ERR_CANT_OPEN":
						resultLabel.Text = _txtHelper.getText("errCantOpenServer");
						break;
					case "ERR_CANT_OPEN_SOCKET":
						resultLabel.Text = _txtHelper.getText("errCantOpenSocket");
						break;
					case "ERR_CANT_LAUNCH":
						resultLabel.Text = _txtHelper.getText("errUserOrPwdIncorrect");
						break;
					default:
						resultLabel.Text = _txtHelper.getText("errUnknow") + " : " + strRetour;
						break;
				}
			}
		}
	}
}
