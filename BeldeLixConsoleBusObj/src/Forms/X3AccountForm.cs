/*
 * Shows a login dialog for a given server, folder and language. It reuses the account form's
 * controls, with the administration label, server label and port box hidden. The typed user name
 * and password are checked by opening and then closing a client connection. A connect result
 * without the error prefix sets DialogResult to OK, after which the caller reads UserX3 and
 * PassX3.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;

namespace BeldeLix.Console.BusObj.Forms
{
    public class X3AccountForm : AdxAccountForm
    {
        protected string _strFolder;
        protected string _strLang;

        /// <summary>
        /// The folder and language are stored only for the connection attempt made when OK is
        /// clicked.
        /// </summary>
        public X3AccountForm(Serveur pServeur, string pstrFolder, string pstrLang, Config pConfig) :
            base(pServeur, false, pConfig)
        {
            _strFolder = pstrFolder;
            _strLang = pstrLang;

            // -
            this.SuspendLayout();
            // These controls are hidden rather than removed, so the base form's layout stays as
            // designed.
            adminLabel.Visible = false;
            serverLabel.Visible = false;
            portTextBox.Visible = false;
            // -
            this.Text = _txtHelper.getText("titX3Login");
            // -
            titleLabel.Text = _txtHelper.getText("lblX3Login");
            accountlabel.Text = _txtHelper.getText("lblAdxUser");
            pwdLabel.Text = _txtHelper.getText("lblPwd");
            // -
            btOk.Text = _txtHelper.getText("btnOk");
            btCancel.Text = _txtHelper.getText("btnCancel");
            resultLabel.Text = "";
            // -
            userTextBox.Text = "Admin";
            pwdTextBox.Text = "";
            // -
            panel1.BackgroundImage = (Image)RessourceHelper.getResource(ResourceTypes.IMAGE, "account.jpg", _cfgConfig);
            // -
            resultLabel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            resultLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // -
            serverLabel.BackColor = Color.Transparent;
            // -
            this.ResumeLayout(false);
        }

        /// <summary>
        /// An empty user name shows an error and leaves the dialog open; the password may be empty.
        /// </summary>
        protected override void btOk_Click(object sender, EventArgs e)
        {
            if (userTextBox.Text != "")
            {
                // on passe le curseur en sablier
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                // on tente de se connecter
                AdxClient adxsrv = null;
                // The result starts as the error prefix. The catch replaces it with the prefix
                // plus UNKNOW and the exception message, so any exception counts as a failed
                // login.
                string strConnectResult = CommCST.CST_ERR_MESSAGE_PREFIX;
                try
                {
                    adxsrv = new AdxClient(_strFolder, userTextBox.Text, pwdTextBox.Text, _strLang, _srvAdxAdmin, _cfgConfig);
                    strConnectResult = adxsrv.connect();
                    // The connection is closed right after connect, because it serves only to test
                    // the credentials.
                    adxsrv.close();
                }
                catch (Exception exc)
                {
                    // -
                    _cfgConfig.MODULETRACE.error(exc);
                    strConnectResult = CommCST.CST_ERR_MESSAGE_PREFIX + "UNKNOW - " + exc.Message;
                }
                // -
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow;
                if (strConnectResult.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX))
                {
                    // -
                    resultLabel.Image = (Image)((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "error16.ico", _cfgConfig)).ToBitmap();
                    resultLabel.Text = _txtHelper.getText("errConnectEchec");
                    // Exact result codes map to specific messages. ERR_CANT_OPEN_SERVER and
                    // ERR_CANT_OPEN share one message, and ERR_CANT_LAUNCH is reported as a wrong
                    // user or password. Any other result shows a generic message with the raw
                    // text, and the dialog stays open.
                    switch (strConnectResult)
                    {
                        case "ERR_CANT_OPEN_SERVER":
                        case "ERR_CANT_OPEN":
                            MessageBox.Show(_txtHelper.getText("errCantOpenServer"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                        case "ERR_CANT_OPEN_SOCKET":
                            MessageBox.Show(_txtHelper.getText("errCantOpenSocket"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                        case "ERR_CANT_LAUNCH":
                            MessageBox.Show(_txtHelper.getText("errUserOrPwdIncorrect"), _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                        default:
                            MessageBox.Show(_txtHelper.getText("errUnknow") + " : " + strConnectResult, _txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                    }
                }
                else
                {
                    // -
                    resultLabel.Image = (Image)((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "check16.ico", _cfgConfig)).ToBitmap();
                    resultLabel.Text = _txtHelper.getText("msgTitConnectOk");
                    // After a 500 ms pause, setting DialogResult closes the dialog when it is
                    // shown modally.
                    System.Threading.Thread.Sleep(500);
                    // -
                    this.DialogResult = DialogResult.OK;
                }
            }
            else
            {
                MessageBox.Show(_txtHelper.getText("errX3UserRequire"), _txtHelper.getText("errConnectEchec"),
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Both properties read the text boxes directly, so they reflect whatever was typed, not
        /// only credentials that were accepted.
        /// </summary>
        public virtual string UserX3
        {
            get 
            {
                return userTextBox.Text;
            }
        }

        public virtual string PassX3
        {
            get
            {
                return pwdTextBox.Text;
            }
        }
    }
}
