/*
 * A two-page wizard dialog. Page one collects host, port, user and password. Next connects through
 * AdxAdmin, keeps the host and its platform, saves the account if asked, and shows page two. Page
 * two lists the solutions or components returned by the caller's delegates, each row's Tag holding
 * its object. Next there runs CheckRuntime and, if it passes, sets SelectedObject and closes with
 * OK. _bFirst tells Button2Click which page is shown, and firstForm and secondForm swap panelfond
 * and panel2 inside panelContainer.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.CommonControls
{
	/// <summary>
	/// Remote install picker: first the host and its account, then the components of the asked
	/// families (or the solutions) that the host's admin daemon lists; the chosen one is
	/// SelectedObject. The solution wizards derive from it and add their own steps.
	/// </summary>
	public class AdxFrmInstallation : Form
	{
		/// <summary>
		/// Logger named after this class, used to log Next clicks at Info level.
		/// </summary>
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// What is picked: a solution, a component, or the steps of an import or folder wizard.
		/// </summary>
		public enum InstallationType { SOLUTION, ITEM, Import, INST_BASE }

		/// <summary>Solutions of a host.</summary>
		public delegate ArrayList GetItemSolutionDelegate(Serveur psrv);

		/// <summary>Components of a host of some families (and types, when given).</summary>
		public delegate ArrayList GetItemComponentDelegate(Serveur psrv, string[] pstrFamilies, string[] pstrTypes);

		protected Config _cfgConfig;
		protected ITrace _traceHelper;
		protected IText _txtHelper;
		/// <summary>
		/// Only SOLUTION switches the titles and the list to solutions; every other value lists
		/// components.
		/// </summary>
		protected InstallationType _instType = InstallationType.ITEM;
		protected GetItemSolutionDelegate _solDelegate;
		protected GetItemComponentDelegate _compDelegate;
		/// <summary>
		/// Passed as is to the component delegate; _strType is passed only when _bAlltype is false.
		/// </summary>
		protected string[] _strFamilly;
		protected string[] _strType;
		/// <summary>All types of the families, whatever _strType holds.</summary>
		protected bool _bAlltype;
		/// <summary>Components already configured may be picked too (else only idle ones).</summary>
		protected bool _bActive;
		/// <summary>True while the host page shows.</summary>
		protected bool _bFirst = true;
		/// <summary>
		/// The platform reported on the last successful connect; null after a failed one.
		/// </summary>
		protected string _strCurrentPlatform;
		/// <summary>
		/// Set only after a successful connect and handed to the delegates; null until then.
		/// </summary>
		protected Serveur _srvCurrent;

		protected PictureBox icone;
		protected Label titre;
		protected Label description;
		protected Label label1;
		protected Label label2;
		protected Label label3;
		protected Label label4;
		protected Panel panel1;
		protected Panel panel2;
		private Panel panelButtons;
		protected Panel panelContainer;
		protected Panel panelfond;
		protected GroupBox groupBox1;
		protected TextBox textBox1;
		protected TextBox textBox2;
		protected TextBox textBox3;
		protected TextBox textBox4;
		protected CheckBox checkBox2;
		protected ListView listView1;
		protected Button button1;
		protected Button button2;
		protected Button button4;

		/// <summary>
		/// Set by Next from the selected row's Tag; null until then.
		/// </summary>
		private object _objSelected;

		public AdxFrmInstallation()
		{
			InitializeComponent();
		}

		/// <summary>
		/// setTexts needs _txtHelper and _cfgConfig, so it runs after they are set. The
		/// parameterless constructor alone leaves texts and config unset.
		/// </summary>
		public AdxFrmInstallation(Config pConfig) : this()
		{
			_cfgConfig = pConfig;
			_traceHelper = pConfig.MODULETRACE;
			_txtHelper = RessourceHelper.getText(pConfig);
			setTexts();
		}

		/// <summary>
		/// Defaults: no family or type filter, all types, and components already configured are
		/// included.
		/// </summary>
		public AdxFrmInstallation(InstallationType pType, GetItemSolutionDelegate pSolDelegate, GetItemComponentDelegate pCompDelegate, Config pConfig)
			: this(pType, pSolDelegate, pCompDelegate, null, null, true, true, pConfig)
		{
		}

		public AdxFrmInstallation(InstallationType pType, GetItemSolutionDelegate pSolDelegate, GetItemComponentDelegate pCompDelegate,
			string[] pstrFamilies, string[] pstrTypes, bool pbAlltype, bool pbActive, Config pConfig) : this(pConfig)
		{
			_instType = pType;
			_solDelegate = pSolDelegate;
			_compDelegate = pCompDelegate;
			_strFamilly = pstrFamilies;
			_strType = pstrTypes;
			_bAlltype = pbAlltype;
			_bActive = pbActive;
			// Shows the host page right away, so the dialog opens on it.
			firstForm();
		}

		/// <summary>
		/// The chosen solution or component.
		/// </summary>
		public object SelectedObject
		{
			get { return _objSelected; }
			set { _objSelected = value; }
		}

		/// <summary>
		/// panel2 holds the list page but is only put into panelContainer by secondForm. A
		/// double-click on the list goes through the same handler as Next.
		/// </summary>
		private void InitializeComponent()
		{
			icone = new PictureBox();
			titre = new Label();
			description = new Label();
			label1 = new Label();
			label2 = new Label();
			label3 = new Label();
			label4 = new Label();
			panel1 = new Panel();
			panel2 = new Panel();
			panelButtons = new Panel();
			panelContainer = new Panel();
			panelfond = new Panel();
			groupBox1 = new GroupBox();
			textBox1 = new TextBox();
			textBox2 = new TextBox();
			textBox3 = new TextBox();
			textBox4 = new TextBox();
			checkBox2 = new CheckBox();
			listView1 = new ListView();
			button1 = new Button();
			button2 = new Button();
			button4 = new Button();

			panel1.Dock = DockStyle.Top;
			panel1.Height = 60;
			panel1.BackColor = Color.White;
			icone.SetBounds(8, 8, 40, 40);
			icone.SizeMode = PictureBoxSizeMode.CenterImage;
			titre.SetBounds(56, 8, 400, 18);
			titre.Font = new Font(Font, FontStyle.Bold);
			description.SetBounds(64, 28, 400, 28);
			panel1.Controls.AddRange(new Control[] { icone, titre, description });

			panelButtons.Dock = DockStyle.Bottom;
			panelButtons.Height = 40;
			button4.SetBounds(200, 8, 80, 24);
			button2.SetBounds(290, 8, 80, 24);
			button1.SetBounds(380, 8, 80, 24);
			button1.DialogResult = DialogResult.Cancel;
			button2.Name = "button2";
			button2.Click += new EventHandler(Button2Click);
			button4.Click += new EventHandler(Button4Click);
			panelButtons.Controls.AddRange(new Control[] { button4, button2, button1 });

			panelContainer.Dock = DockStyle.Fill;
			panelfond.Dock = DockStyle.Fill;
			groupBox1.SetBounds(16, 16, 420, 160);
			Label[] labels = new Label[] { label1, label2, label3, label4 };
			TextBox[] boxes = new TextBox[] { textBox1, textBox2, textBox3, textBox4 };
			for (int i = 0; i < 4; i++)
			{
				labels[i].SetBounds(12, 24 + i * 30, 140, 20);
				boxes[i].SetBounds(160, 22 + i * 30, 230, 21);
				groupBox1.Controls.Add(labels[i]);
				groupBox1.Controls.Add(boxes[i]);
			}
			textBox1.Name = "textBox1";
			textBox2.Name = "textBox2";
			textBox3.Name = "textBox3";
			textBox4.Name = "textBox4";
			textBox4.PasswordChar = '*';
			checkBox2.SetBounds(160, 140, 230, 18);
			groupBox1.Controls.Add(checkBox2);
			panelfond.Controls.Add(groupBox1);
			panelContainer.Controls.Add(panelfond);

			listView1.Name = "listView1";
			listView1.Dock = DockStyle.Fill;
			listView1.View = View.Details;
			listView1.FullRowSelect = true;
			listView1.MultiSelect = false;
			listView1.HideSelection = false;
			listView1.SmallImageList = new ImageList();
			listView1.DoubleClick += new EventHandler(Button2Click);
			// the list page (the wizards swap it with their own pages in panelContainer)
			panel2.Dock = DockStyle.Fill;
			panel2.Controls.Add(listView1);

			ClientSize = new Size(474, 353);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterParent;
			MaximizeBox = false;
			MinimizeBox = false;
			CancelButton = button1;
			AcceptButton = button2;
			Controls.Add(panelContainer);
			Controls.Add(panelButtons);
			Controls.Add(panel1);
		}

		private void setTexts()
		{
			label1.Text = _txtHelper.getText("lblServer");
			label2.Text = _txtHelper.getText("lblPort");
			label3.Text = _txtHelper.getText("lblUser");
			label4.Text = _txtHelper.getText("lblPassword");
			checkBox2.Text = _txtHelper.getText("lblSavePwd");
			button1.Text = _txtHelper.getText("btnCancel");
			button2.Text = _txtHelper.getText("btnNext");
			button4.Text = _txtHelper.getText("btnPrevious");
			Text = _txtHelper.getText("titInstallation");
			icone.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "consoleImport32.ico", _cfgConfig)).ToBitmap();
		}

		/// <summary>
		/// Titles of the current page.
		/// </summary>
		protected virtual void getTitres()
		{
			// Example: on the list page with _instType ITEM, the keys are titCompoChoice and
			// lblCompoChoice.
			titre.Text = _txtHelper.getText(_bFirst ? "titServerChoice" : (_instType == InstallationType.SOLUTION ? "titSolutionChoice" : "titCompoChoice"));
			description.Text = _txtHelper.getText(_bFirst ? "lblServerChoice" : (_instType == InstallationType.SOLUTION ? "lblSolutionChoice" : "lblCompoChoice"));
		}

		/// <summary>
		/// The host page, filled from the last host chosen.
		/// </summary>
		protected virtual void firstForm()
		{
			_bFirst = true;
			// Cleared, then refilled, so only one page is in the container at a time.
			panelContainer.Controls.Clear();
			panelContainer.Controls.Add(panelfond);
			// After Previous, the fields are refilled from the host that connected. The password
			// box keeps what was typed.
			if (_srvCurrent != null)
			{
				textBox1.Text = _srvCurrent.getHostName();
				textBox2.Text = _srvCurrent.getPort();
				textBox3.Text = _srvCurrent.getUser();
			}
			else if (textBox2.Text == "" && _cfgConfig != null)
			{
				// the module's key, then the global settings, then the default (as ServeurProvider.getServeur)
				Config cfgGlobal = Config.getConfig();
				// Runs only when no host has connected yet and the port box is empty, so values
				// typed earlier are not overwritten. Each ?? moves on when the value before it is
				// null.
				textBox2.Text = _cfgConfig.getValue(_cfgConfig.getModuleParameter(CommCST.CST_MODULE_ADXD_PORT))
					?? cfgGlobal.getValue(cfgGlobal.getModuleParameter(CommCST.CST_MODULE_ADXD_PORT)) ?? CommCST.CST_DEFAULT_ADXD_PORT;
				textBox3.Text = _cfgConfig.getValue(_cfgConfig.getModuleParameter(CommCST.CST_MODULE_ADXD_USER))
					?? cfgGlobal.getValue(cfgGlobal.getModuleParameter(CommCST.CST_MODULE_ADXD_USER)) ?? CommCST.CST_DEFAULT_ADXD_USER;
			}
			// There is no page before the host page, so Previous is hidden.
			button4.Visible = false;
			getTitres();
		}

		/// <summary>
		/// The list page: the solutions or the components of the host, as the delegates give them.
		/// </summary>
		protected virtual void secondForm()
		{
			_bFirst = false;
			// Rows, columns and images are cleared so that returning after Previous does not stack
			// old content.
			listView1.Items.Clear();
			listView1.Columns.Clear();
			listView1.SmallImageList.Images.Clear();
			ArrayList lstItems = null;
			// SOLUTION without a solution delegate falls to the component branch when a component
			// delegate is given.
			if (_instType == InstallationType.SOLUTION && _solDelegate != null)
			{
				foreach (string strCol in new string[] { "hdrName", "hdrLabel", "hdrType", "hdrPath" })
				{
					listView1.Columns.Add(_txtHelper.getText(strCol), 110, HorizontalAlignment.Left);
				}
				lstItems = _solDelegate(_srvCurrent);
				// A null result from the delegate shows an empty list.
				foreach (IAdxSolution sol in lstItems ?? new ArrayList())
				{
					ListViewItem item = new ListViewItem(new string[] { sol.Name, sol.Label, sol.Type, sol.ConfigPath });
					item.Tag = sol;
					listView1.Items.Add(item);
				}
			}
			else if (_compDelegate != null)
			{
				foreach (string strCol in new string[] { "hdrName", "hdrType", "hdrVersion", "hdrState", "hdrPath" })
				{
					listView1.Columns.Add(_txtHelper.getText(strCol), 88, HorizontalAlignment.Left);
				}
				// With _bAlltype set, null is passed in place of the type list.
				lstItems = _compDelegate(_srvCurrent, _strFamilly, _bAlltype ? null : _strType);
				foreach (IAdxComponent comp in lstItems ?? new ArrayList())
				{
					// With _bActive false, only IDLE components are listed; ACTIVE, UPDATE and
					// UNKNOW are skipped.
					if (!_bActive && comp.Status != CAdxComponentStatus.IDLE)
					{
						continue;
					}
					// The icon is added before its row, so the row's image index is Count - 1.
					// Example: the third row shown gets image 2. Skipped components add no image,
					// so the indexes stay aligned.
					listView1.SmallImageList.Images.Add(ModulesCommons.ModuleCtrl.getComponentIco(comp, _cfgConfig).ToBitmap());
					ListViewItem item = new ListViewItem(new string[] { comp.Name, comp.Type, comp.Version, comp.Status.ToString(), comp.Path },
						listView1.SmallImageList.Images.Count - 1);
					item.Tag = comp;
					listView1.Items.Add(item);
				}
			}
			panelContainer.Controls.Clear();
			panelContainer.Controls.Add(panel2);
			button4.Visible = true;
			getTitres();
		}

		/// <summary>
		/// Whether the item chosen may be taken; the wizards check their runtime here.
		/// </summary>
		protected virtual bool CheckRuntime()
		{
			return true;
		}

		protected virtual void afficheConnectError(string pstrError)
		{
			MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + pstrError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
		}

		/// <summary>
		/// Next: on the host page, connects to the host (its account saved as the check box says)
		/// and shows the list; on the list page, takes the selected item.
		/// </summary>
		protected virtual void Button2Click(object sender, EventArgs e)
		{
			if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
			if (_bFirst)
			{
				// Host and port are required; the user may be empty.
				if (textBox1.Text.Trim() == "")
				{
					afficheConnectError(_txtHelper.getText("errServerEmpty"));
					return;
				}
				if (textBox2.Text.Trim() == "")
				{
					afficheConnectError(_txtHelper.getText("errPortRequired"));
					return;
				}
				Serveur srv = new Serveur(textBox1.Text.Trim(), textBox2.Text.Trim(), textBox3.Text.Trim(), AdxServeur.cryptPasswd(textBox4.Text), _cfgConfig);
				// With no password typed, the saved host's password is reused when its user equals
				// the typed one, so a saved account connects without retyping.
				if (textBox4.Text == "")
				{
					Serveur srvKnown = ServeurProvider.getServeur(srv.getHostName(), _cfgConfig);
					if (srvKnown.getUser() == srv.getUser()) srv.setPwd(srvKnown.getPwd());
				}
				AdxAdmin adm = new AdxAdmin(srv, _cfgConfig);
				Cursor = Cursors.WaitCursor;
				string strRet = adm.connect();
				// The platform is read while the connection is still open, before close.
				_strCurrentPlatform = strRet == AdxServeur.CST_RESPONSE_OK ? adm.getPlatForm() : null;
				adm.close();
				Cursor = Cursors.Default;
				// On failure the host page stays, showing the reply.
				if (strRet != AdxServeur.CST_RESPONSE_OK)
				{
					afficheConnectError(strRet);
					return;
				}
				// The account is saved only after a successful connect, and only when the box is
				// checked.
				if (checkBox2.Checked)
				{
					ServeurProvider.setServeur(srv, _cfgConfig);
				}
				_srvCurrent = srv;
				secondForm();
				return;
			}
			// Also reached by double-clicking the list.
			if (listView1.SelectedItems.Count == 0)
			{
				MessageBox.Show(_txtHelper.getText("msgSelectConfCompo"), Text);
				return;
			}
			// A derived wizard can refuse here; the dialog then stays open and SelectedObject is
			// unchanged.
			if (CheckRuntime())
			{
				SelectedObject = listView1.SelectedItems[0].Tag;
				DialogResult = DialogResult.OK;
			}
		}

		/// <summary>
		/// Back to the host page.
		/// </summary>
		protected virtual void Button4Click(object sender, EventArgs e)
		{
			// The list stays as it was until secondForm clears it on the next connect.
			firstForm();
		}
	}
}
