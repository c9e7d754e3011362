/*
 * Shows, in a fixed-size dialog, the sessions running on a runtime's server and reloads them on
 * demand. The six-argument constructor stores the solution, the dialog's server, port and path,
 * the controller and the configuration; it then fills every label from the configuration's texts
 * and wires the refresh and help handlers. Each refresh runs chargeListeUtilisateurs, which
 * connects to the runtime's host and runs the psadx listing command there. It keeps the lines
 * whose second field begins with the chosen port, fills the list, and writes a count or an error
 * into the read-only text box.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Text.RegularExpressions;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;


namespace BeldeLix.Console.Solution.Forms
{
	
	public class Frm_Sessions : System.Windows.Forms.Form
	{
		
		private Config											_cfgConfig				= null;
		private ITrace											_traceHelper			= null;
		private IText											_txtHelper				= null;

		/// <summary>
		/// Count of sessions from the last load, read and written through NbUsers.
		/// </summary>
		private int												_nbUsers = -1;
		/// <summary>
		/// Port, path and server handed to the dialog; the port drives both the early empty check
		/// and the line filter, and the server is compared with the runtime's host.
		/// </summary>
		private string											_strPort = null;
		private string											_strPath = null;
		private string											_strServer = null;
		private SolutionCtrl									_solutionCtrl = null;
		/// <summary>
		/// Supplies the runtime component whose server name, path and port the listing uses.
		/// </summary>
		private IAdxSolution									_adxsolution = null;

		private System.ComponentModel.IContainer components 	= null;
		private System.Windows.Forms.ColumnHeader columnHeaderLogin;
		private System.Windows.Forms.ColumnHeader columnHeaderFolder;
		private System.Windows.Forms.ColumnHeader columnHeaderUser;
		private System.Windows.Forms.ColumnHeader columnHeaderPort;
		private System.Windows.Forms.ColumnHeader columnHeaderID;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.Button btOk;
		private System.Windows.Forms.Button btCancel;
		private System.Windows.Forms.LinkLabel linkLabel1;
		private System.Windows.Forms.PictureBox pictHelp;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label description;
		private System.Windows.Forms.Label titre;
		private System.Windows.Forms.PictureBox icone;
		private System.Windows.Forms.Panel panelfond;


		/// <summary>
		/// Only builds the controls; the fields stay at their initial values and no handlers are
		/// wired, so loading relies on the six-argument constructor having run.
		/// </summary>
		public Frm_Sessions()
		{
			InitializeComponent();
		}

		/// <summary>
		/// pConfig must not be null; it is used at once for tracing, texts and resources.
		/// </summary>
		public Frm_Sessions( IAdxSolution padxSol,
							 string pstrServer,
							 string pstrPort,
							 string pstrPath, 
							 SolutionCtrl pSolutionCtrl,
							 Config pConfig ) : this()
		{
			_adxsolution		= padxSol;
			_strPort			= pstrPort;
			_strPath			= pstrPath;
			_strServer			= pstrServer;
			_solutionCtrl		= pSolutionCtrl;
			_cfgConfig			= pConfig;
			_traceHelper		= _cfgConfig.MODULETRACE;
			_txtHelper			= RessourceHelper.getText( _cfgConfig );


			this.Icon			= (Icon) RessourceHelper.getResource( ResourceTypes.ICON, "beldelix.ico",_cfgConfig);
			this.panelfond.BackgroundImage = (Image) RessourceHelper.getResource( ResourceTypes.IMAGE, "fond_dialog.jpg",_cfgConfig);
			// Icons are converted with ToBitmap because PictureBox.Image takes an Image, not an
			// Icon.
			this.icone.Image   = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "usrworld32.ico",_cfgConfig)).ToBitmap();
			this.pictHelp.Image   = ((Icon) RessourceHelper.getResource( ResourceTypes.ICON, "help16.ico",_cfgConfig)).ToBitmap();

			icone.BackColor = Color.Transparent;

			this.Text = _txtHelper.getText( "tipLstUserConnect" );
			// The window caption and the header title share one text key.
			this.titre.Text=_txtHelper.getText( "tipLstUserConnect" );
			this.titre.BackColor = Color.Transparent;
			this.description.Text="";
			this.description.BackColor = Color.Transparent;
			
			this.linkLabel1.Text=_txtHelper.getText( "mnuInfAide" );
			this.linkLabel1.LinkClicked +=new LinkLabelLinkClickedEventHandler(linkLabel1_LinkClicked);
			
			this.btOk.Text=_txtHelper.getText( "btnRefresh" );
			this.btCancel.Text=_txtHelper.getText( "btnClose" );
			this.columnHeaderID.Text=_txtHelper.getText( "hdrId" );
			this.columnHeaderPort.Text=_txtHelper.getText( "hdrPort" );
			this.columnHeaderUser.Text=_txtHelper.getText( "hdrUser" );
			this.columnHeaderFolder.Text=_txtHelper.getText( "hdrFolder" );
			this.columnHeaderLogin.Text=_txtHelper.getText( "hdrLogin" );



			// The button declared as btOk is relabelled as the refresh button above and reloads
			// the list; closing is left to btCancel.
			this.btOk.Click += new EventHandler(btRefresh_Click);
		}

		
		/// <summary>
		/// Disposes the designer container when called from Dispose(), then lets the base form
		/// release its own resources.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}


		#region Code généré par le Concepteur Windows Form

		/// <summary>
		/// Lays out a 400x485 dialog from top to bottom: header panel 0-72, list 75-396, message
		/// box 396-438, separator at 438, help link and buttons near 451-457. AcceptButton and
		/// CancelButton both point to btCancel, so Enter and Escape both close the dialog with
		/// DialogResult.Cancel.
		/// </summary>
		private void InitializeComponent()
		{
			this.icone = new System.Windows.Forms.PictureBox();
			this.titre = new System.Windows.Forms.Label();
			this.description = new System.Windows.Forms.Label();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.pictHelp = new System.Windows.Forms.PictureBox();
			this.linkLabel1 = new System.Windows.Forms.LinkLabel();
			this.btCancel = new System.Windows.Forms.Button();
			this.btOk = new System.Windows.Forms.Button();
			this.panelfond = new System.Windows.Forms.Panel();
			this.listView1 = new System.Windows.Forms.ListView();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.columnHeaderID = new System.Windows.Forms.ColumnHeader();
			this.columnHeaderPort = new System.Windows.Forms.ColumnHeader();
			this.columnHeaderUser = new System.Windows.Forms.ColumnHeader();
			this.columnHeaderFolder = new System.Windows.Forms.ColumnHeader();
			this.columnHeaderLogin = new System.Windows.Forms.ColumnHeader();
			this.panelfond.SuspendLayout();
			this.SuspendLayout();
			// 
			// icone
			// 
			this.icone.BackColor = System.Drawing.Color.Transparent;
			this.icone.Location = new System.Drawing.Point(16, 16);
			this.icone.Name = "icone";
			this.icone.Size = new System.Drawing.Size(32, 32);
			this.icone.TabIndex = 1;
			this.icone.TabStop = false;
			// 
			// titre
			// 
			this.titre.BackColor = System.Drawing.Color.Transparent;
			this.titre.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
			this.titre.ForeColor = System.Drawing.Color.White;
			this.titre.Location = new System.Drawing.Point(64, 14);
			this.titre.Name = "titre";
			this.titre.Size = new System.Drawing.Size(330, 16);
			this.titre.TabIndex = 2;
			this.titre.Text = "label1";
			// 
			// description
			// 
			this.description.BackColor = System.Drawing.Color.Transparent;
			this.description.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.description.ForeColor = System.Drawing.Color.White;
			this.description.Location = new System.Drawing.Point(62, 34);
			this.description.Name = "description";
			this.description.Size = new System.Drawing.Size(330, 32);
			this.description.TabIndex = 3;
			this.description.Text = "label2";
			// 
			// groupBox1
			// 
			this.groupBox1.Location = new System.Drawing.Point(0, 438);
			this.groupBox1.Name = "groupBox1";
            this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.groupBox1.Size = new System.Drawing.Size(400, 3);
			this.groupBox1.TabIndex = 8;
			this.groupBox1.TabStop = false;
			// 
			// pictHelp
			// 
			this.pictHelp.Location = new System.Drawing.Point(8, 457);
			this.pictHelp.Name = "pictHelp";
			this.pictHelp.Size = new System.Drawing.Size(16, 16);
			this.pictHelp.TabIndex = 9;
			this.pictHelp.TabStop = false;
			// 
			// linkLabel1
			// 
			this.linkLabel1.Location = new System.Drawing.Point(32, 457);
			this.linkLabel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.linkLabel1.Name = "linkLabel1";
			this.linkLabel1.BackColor = System.Drawing.Color.Transparent;
            this.linkLabel1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.linkLabel1.Size = new System.Drawing.Size(136, 16);
			this.linkLabel1.TabIndex = 10;
			this.linkLabel1.TabStop = true;
			this.linkLabel1.Text = "linkLabel1";
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btCancel.Location = new System.Drawing.Point(210, 451);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 24);
			this.btCancel.TabIndex = 11;
			this.btCancel.Text = "button1";
			// 
			// btOk
			// 
            this.btOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btOk.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btOk.Location = new System.Drawing.Point(296, 451);
			this.btOk.Name = "btOk";
			this.btOk.Size = new System.Drawing.Size(80, 24);
			this.btOk.TabIndex = 12;
			this.btOk.Text = "button2";
			// 
			// panelfond
			// 
			this.panelfond.Controls.Add(this.description);
			this.panelfond.Controls.Add(this.titre);
			this.panelfond.Controls.Add(this.icone);
			this.panelfond.Location = new System.Drawing.Point(0, 0);
			this.panelfond.Name = "panelfond";
			this.panelfond.Size = new System.Drawing.Size(400, 72);
			this.panelfond.TabIndex = 16;
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.columnHeaderID,
																						this.columnHeaderPort,
																						this.columnHeaderUser,
																						this.columnHeaderFolder,
																						this.columnHeaderLogin});
			this.listView1.FullRowSelect = true;
            this.listView1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.listView1.GridLines = true;
			this.listView1.Location = new System.Drawing.Point(0, 75);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(400, 321);
			this.listView1.TabIndex = 18;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(0, 396);
            this.textBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.textBox1.Multiline = true;
			this.textBox1.Name = "textBox1";
			this.textBox1.ReadOnly = true;
			this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.textBox1.Size = new System.Drawing.Size(399, 42);
			this.textBox1.TabIndex = 19;
			// 
			// Frm_Sessions
			// 
			this.AcceptButton = this.btCancel;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.SizeGripStyle = SizeGripStyle.Hide;
			this.CancelButton = this.btCancel;
			this.ClientSize = new System.Drawing.Size(400, 485);
			this.Controls.Add(this.textBox1);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.btOk);
			this.Controls.Add(this.btCancel);
			this.Controls.Add(this.linkLabel1);
			this.Controls.Add(this.pictHelp);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.panelfond);
			this.Name = "Frm_Sessions";
			this.Text = "Frm_ImpFold";
			this.panelfond.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion

		private void linkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			// Logs the handler name through the class-wide log4net logger when info logging is on.
			if ( log.IsInfoEnabled ) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name );

			// ====================================================
			// Aide en ligne
			HelpObject			helpHelper = (HelpObject) RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
			// A temporary button serves as the parent control for the help window.
			Button tmpbtn = new Button ();
			// When no help resource is found, the click does nothing.
			if ( helpHelper != null )
			{
				helpHelper.ShowHelpTopic( tmpbtn, @"CONSOLE/INDEX.htm" );
			}
		}


		/// <summary>
		/// GetSet NbUsers
		/// </summary>		
		public int NbUsers
		{
			// Holds -1 until a load succeeds, then the number of listed sessions.
			set
			{
				_nbUsers=value;
			}
			get
			{
				return _nbUsers;
			}
		}
		

		#region GESTION DES EVENEMENTS
		/*------------------------------------------------------------------------------
			Gestion des évènements : 
				btRefresh_Click				Rafraîchir la liste des utilisateurs connectés
		------------------------------------------------------------------------------*/

		private void btRefresh_Click(object sender, System.EventArgs e)
		{
			// ====================================================
			// Resynchroniser les données

			this.SuspendLayout();
			// The Boolean result is ignored here; any failure already shows its message in
			// textBox1.
			chargeListeUtilisateurs();
			this.ResumeLayout( true );
		}

		#endregion

		#region REFRESH USERS
		/*------------------------------------------------------------------------------
			Refraichissement de la liste des sessions
		------------------------------------------------------------------------------*/
		/// <summary>
		/// Charge la liste des utilisateurs connectés au serveur
		/// </summary>
		public bool chargeListeUtilisateurs()
		{
			String				strReponseError=null;
			String				strReponseString=null;
			StringReader		strReader;
			String				strLine;
			String[]			data;

			// -1 marks a failed load and remains on every early return; it becomes 0 only once the
			// listing has been received.
			this._nbUsers	=  -1;
			// Every return path below calls EndUpdate to pair with this call.
			listView1.BeginUpdate();
			listView1.Items.Clear();

			// Full host name of the server the dialog was opened for, compared below with the
			// runtime's host.
			String		strS_hostname = Serveur.getFullHostName( _strServer, _cfgConfig );
			string		strS_port = _strPort;
			Boolean		recherchemblocal = false;

			// An empty port aborts before any connection is opened.
			if ( strS_port == "" )
			{
				textBox1.Text = _txtHelper.getText( "errPortRequired" );
				listView1.EndUpdate();
				return false;
			}


			// The listing always runs on the runtime's own host, path and credentials, not on the
			// dialog's server.
			String				strHostName = Serveur.getFullHostName( _adxsolution.ComponentRuntimeMain.ServerName, _cfgConfig );
			String				strPath		= _adxsolution.ComponentRuntimeMain.Path;				
			String				strPort		= _adxsolution.ComponentRuntimeMain.dictionnaryGet( "runtime.adxd.adxport" ).Trim();	

			// Gets the Serveur for the runtime's host; chargeServeur fills it before its host,
			// port, user and password are read.
			Serveur serveur	= ServeurProvider.getServeur( strHostName, _cfgConfig );

			// The port given to the dialog replaces the runtime's configured port for filtering.
			if ( strS_port != strPort )
				strPort = strS_port;
			// Si on travaille sur un server autre que local
			if ( strS_hostname != strHostName )
				recherchemblocal = true;


			//Chargement des données serveur
			if (! _solutionCtrl.chargeServeur( serveur, _cfgConfig ) )
			{
				textBox1.Text = _txtHelper.getText( "errGetNbUsrConnected" );
				listView1.EndUpdate();
				return false;
			}

			// Host, port, user and password are read from serveur only after chargeServeur has
			// succeeded.
			SadFsq _Serveur = new SadFsq( serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(), _cfgConfig );
			// Anything other than CST_RESPONSE_OK is shown after the error text along with the
			// response itself.
			String				uReponse	= _Serveur.connect();

			if ( uReponse != AdxServeur.CST_RESPONSE_OK )
			{
				textBox1.Text = _txtHelper.getText( "errGetNbUsrConnected" )+"\r\n"+uReponse;
				_Serveur.close();
				listView1.EndUpdate();
				return false;
			}

			// The Unix script changes to the runtime path, sources its .profile, enters tmp and
			// runs bin/psadx -nfpx. The Windows script switches to the path's drive letter
			// (strPath must not be empty), changes to the path, calls bin\env.bat, enters tmp and
			// runs bin\psadx.exe -nfpx.
			if ( _Serveur.PlateForm == ConfigCST.CST_UNIX )
			{
				// Commandes pour unix
				uReponse = _Serveur.runUnixCmd( "cd "+quoteUnix( strPath )+"\n. "+quoteUnix( strPath )+"/.profile \ncd tmp \n"+quoteUnix( strPath )+"/bin/psadx -nfpx", 
					out strReponseString,
					out strReponseError );
			}
			else
			{
				// Commandes pour windows
				uReponse = _Serveur.runDosCmd( strPath.Substring( 0, 1 )+":\r\ncd "+quoteDos( strPath )+"\r\ncall "+quoteDos( strPath+@"\bin\env.bat" )+" \r\ncd tmp \r\n"+quoteDos( strPath+@"\bin\psadx.exe" )+" -nfpx", 
					out strReponseString,
					out strReponseError );
			}
			// The connection is closed before the result is checked, so both outcomes release it.
			_Serveur.close();

			// Any text on the error stream counts as failure, even when the command itself reports
			// OK.
			if (( uReponse != AdxServeur.CST_RESPONSE_OK ) || ( strReponseError.Trim() != "" ))
			{
				textBox1.Text = _txtHelper.getText( "errGetNbUsrConnected" )+"\r\n"+strReponseError;
				listView1.EndUpdate();
				return false;
			}

			// Parses the command's standard output line by line.
			strReader = new StringReader( strReponseString );
			// The first two lines of the listing are discarded; only the lines after them are
			// parsed.
			strReader.ReadLine();
			strReader.ReadLine();

			strLine = null;
			this._nbUsers=0;
			// Each remaining line is one candidate session row.
			while ((strLine = strReader.ReadLine()) != null)
			{
				string input = strLine;
				// Whitespace runs collapse to one space so Split() yields one field per column,
				// e.g. "12   1890:p3  ADMIN" becomes "12 1890:p3 ADMIN".
				string pattern =@"\s+";
				Regex myRegex = new Regex(pattern);
				input=myRegex.Replace(input," ");

				// Split() with no arguments splits on whitespace, so a line that starts with
				// whitespace yields an empty first field and shifts every column right by one.
				data= input.Split( );

				// Lines with fewer than six fields are ignored.
				if( data.Length >= 6)
				{
					// The colon after the port keeps port 1890 from matching a field such as
					// "18901:".
					if( data[1].StartsWith( strPort + ":" ) )
					{
						// Si la ligne est une ligne utilisateur connecté et en plus en local.
						if( data [1].IndexOf( ":p" ) > 0 )
						{
							// With port 1890, a field "1890:p3" has ":p" at index 4 and is listed
							// only when the dialog's host matches the runtime's host; "1890:x" is
							// listed in either case.
							if ( !recherchemblocal ) 
							{
								this._nbUsers++;
								// data[0] becomes the ID cell and the next four fields fill Port,
								// User, Folder and Login; further fields are kept as subitems but
								// have no column to show in.
								ListViewItem item= new ListViewItem( data );
								listView1.Items.Add( item );
							}
						}
						else 
						{
							this._nbUsers++;
							ListViewItem item = new ListViewItem( data );
							listView1.Items.Add( item );
						}
					}
				}
			}
			// Ends the update begun at the top on the success path.
			listView1.EndUpdate();
			if( _nbUsers==-1 )
				_nbUsers=0;

			// Shows the count after its label, e.g. the label followed by " 3" for three listed
			// rows.
			textBox1.Text=_txtHelper.getText( "lblNbUsrConnected" )+" "+_nbUsers;
			return true;
		}

		/// <summary>
		/// Wraps the value in single quotes and turns each embedded quote into '\'' (close, escaped
		/// quote, reopen), so O'Neil becomes 'O'\''Neil'.
		/// </summary>
		private static string quoteUnix( string value )
		{
			return "'" + value.Replace( "'", "'\\''" ) + "'";
		}

		private static string quoteDos( string value )
		{
			// Every double quote is removed rather than escaped, then the value is wrapped in
			// double quotes, so C:\a"b becomes "C:\ab".
			return "\"" + value.Replace( "\"", "" ) + "\"";
		}
		#endregion	

		#region Log4net

		/// <summary>
		/// One logger per class, named after Frm_Sessions and shared by all instances.
		/// </summary>
		private static readonly log4net.ILog			log = log4net.LogManager.GetLogger( System.Reflection.MethodBase.GetCurrentMethod().DeclaringType );
		
		#endregion
	}
}
