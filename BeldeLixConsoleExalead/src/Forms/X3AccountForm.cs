/*
 * A login dialog, built on AdxAccountForm, that checks a user name and password for a server
 * folder by opening and then closing an AdxClient connection. The constructor hides the admin,
 * server and port controls, sets localized texts and pre-fills the user "Admin". btOk_Click treats
 * any reply that starts with the common error prefix as a failure and maps some known codes to
 * specific messages. On success it shows a check icon, pauses briefly and sets DialogResult to OK,
 * after which the caller reads UserX3 and PassX3.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using log4net;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Exalead.Configurators;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
namespace BeldeLix.Console.Exalead.Forms
{
		/// <summary>
		/// Summary description for X3AccountForm.
		/// </summary>
		public class X3AccountForm : AdxAccountForm
		{
			/// <summary>
			/// Server folder passed to AdxClient when the login is tested.
			/// </summary>
			protected string _strFolder;
			/// <summary>
			/// Language code passed to AdxClient along with the folder.
			/// </summary>
			protected string _strLang;
			public X3AccountForm(Serveur pServeur, string pstrFolder, string pstrLang, Config pConfig):base(pServeur, false, pConfig)
			{
				_strFolder = pstrFolder;
				_strLang = pstrLang;
				// Layout is suspended while many controls change, and ResumeLayout(false) at the
				// end applies them in one pass without forcing an immediate relayout.
				SuspendLayout();
				adminLabel.Visible = false;
				serverLabel.Visible = false;
				portTextBox.Visible = false;
				Text = _txtHelper.getText("titX3Login");
				titleLabel.Text = _txtHelper.getText("lblX3Login");
				accountlabel.Text = _txtHelper.getText("lblAdxUser");
				pwdLabel.Text = _txtHelper.getText("lblPwd");
				btOk.Text = _txtHelper.getText("btnOk");
				btCancel.Text = _txtHelper.getText("btnCancel");
				resultLabel.Text = "";
				// The user box starts as "Admin" and the password box starts empty, so OK can be
				// pressed at once for that account.
				userTextBox.Text = "Admin";
				pwdTextBox.Text = "";
					
				panel1.BackgroundImage = (Image) RessourceHelper.getResource(ResourceTypes.IMAGE,"account.jpg", _cfgConfig);
				
				resultLabel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
				resultLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter;
				serverLabel.BackColor = Color.Transparent;
				ResumeLayout(false);
			}




			protected override void btOk_Click(object sender, System.EventArgs e)
			{

				// An empty user name never reaches the server and only shows the "user required"
				// message; the password may be empty.
				if(userTextBox.Text != "")
				{
					// Force cursor display
					System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
					AdxClient srvX3= null;
					string strRetour = CommCST.CST_ERR_MESSAGE_PREFIX;
					try
					{
						// The client combines this form's folder and language with the base form's
						// _srvAdxAdmin server and the shared configuration.
						srvX3 = new AdxClient(_strFolder, 
							userTextBox.Text, 
							pwdTextBox.Text, 
							_strLang,

							_srvAdxAdmin, 
							_cfgConfig );

                        // The connection only tests the credentials: it is closed straight after
                        // connect returns, and only the reply string is kept.
                        strRetour = srvX3.connect();
                        srvX3.close();
					}
					catch(Exception ex)
					{
						_cfgConfig.MODULETRACE.error(ex);
						// An exception gets the error prefix, so it takes the failure path below
						// and ends in the default case with its message appended.
						strRetour = CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW - " + ex.Message; 
					}
					// Force cursor restore
					System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow;
					if(strRetour.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX))
					{
						resultLabel.Image = (Image) ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "error16.ico",_cfgConfig )).ToBitmap();  
						resultLabel.Text = _txtHelper.getText("errConnectEchec");
						// Each case label must equal the whole reply. ERR_CANT_LAUNCH is shown as
						// a wrong user or password, and any other reply, such as exception text,
						// shows the generic message with the raw reply.
						switch(strRetour)
						{
							case "ERR_CANT_OPEN_SERVER" :
							case "ERR_CANT_OPEN" :
								MessageBox.Show(
									_txtHelper.getText("errCantOpenServer"), 
									_txtHelper.getText("errConnectEchec"),
									MessageBoxButtons.OK,
									MessageBoxIcon.Error);
								break;
							case "ERR_CANT_OPEN_SOCKET" :
								MessageBox.Show(
									_txtHelper.getText("errCantOpenSocket"), 
									_txtHelper.getText("errConnectEchec"),
									MessageBoxButtons.OK,
									MessageBoxIcon.Error);
								break;
							case "ERR_CANT_LAUNCH" :
                                MessageBox.Show(
                                    _txtHelper.getText("errUserOrPwdIncorrect"),
                                    _txtHelper.getText("errConnectEchec"),
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error);
                                break;
                            default :
								MessageBox.Show(
									_txtHelper.getText("errUnknow") + " : " + strRetour,
									_txtHelper.getText("errConnectEchec"),
                                    MessageBoxButtons.OK,
									MessageBoxIcon.Error);
								break;
						}
					}
					else
					{
						resultLabel.Image = (Image) ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "check16.ico",_cfgConfig )).ToBitmap();
						resultLabel.Text = _txtHelper.getText("msgTitConnectOk");
						// Sleep blocks the UI thread for half a second, so the success icon and
						// text stay visible before setting DialogResult closes the modal dialog.
						Thread.Sleep(500);
						DialogResult = DialogResult.OK;
					}
				}
				else
				{
					MessageBox.Show(
						_txtHelper.getText("errX3UserRequire"), 
						_txtHelper.getText("errConnectEchec"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
				}
			}



		/// <summary>
		/// Reads the text box each time it is called, so it returns whatever was typed, including
		/// after a failed attempt.
		/// </summary>
		public virtual string UserX3
			{
				get{ return userTextBox.Text;}
			}
			/// <summary>
			/// Returns the password text exactly as typed, without any change.
			/// </summary>
			public virtual string PassX3
			{
				get{ return pwdTextBox.Text;}
			}
		}
}
