/*
 * Shows one solution's properties in an editable frame where the name is locked and the label and
 * comment can be changed, then writes those changes back through an AdxAdmin connection. load
 * builds the frame from the current _adxSolution values and clears _bModified, which edits to the
 * label or comment set again. release and refresh_ButtonClick both ask for confirmation while that
 * flag is set. Saving fetches the whole solution list from the server, changes the matching entry,
 * sends the list back, then copies the values into the local solution and reloads the scope pane.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using RessourceConsole = BeldeLix.Console.Resources;
using ConsoleAdxComponents = BeldeLix.Console.AdxComponents;
using ModuleCommons = BeldeLix.Console.Modules;
using System.Reflection;
using System.Resources;
using BeldeLix.Console.Solution.Forms.Components;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.AdxComponents;

namespace BeldeLix.Console.Solution.ResultPanes
{
	/// <summary>
	/// Description résumée de SolutionPropertiesPanel.
	/// </summary>
	public class SolutionPropertiesPanel : SolutionPanelBase
	{
        /// <summary>
        /// One logger for the class, used only to record method names at Info level in the refresh
        /// and help handlers.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
		
		#region Variables
		/// <summary>
		/// Set by any edit to the label or comment box and cleared by load and by a successful
		/// save; release and refresh read it to decide whether to ask before discarding edits.
		/// </summary>
		public bool						_bModified;
		#endregion

		/// <summary>
		/// Replaced by a new instance on every load, so ClickMnuSave reads the text boxes created
		/// by the most recent load.
		/// </summary>
		private BeldeLix.Console.Solution.Forms.Components.WizardFrameNewSol wizardFrameNewSol1;
	
		private System.ComponentModel.Container components;

		public SolutionPropertiesPanel(ModuleSolution pmodSolution, IAdxSolution padxSol, RessourceConsole.Configuration.Config pConfig):base(pmodSolution, padxSol, pConfig)
		{
			InitializeComponent();
		}

		/// <summary>
		/// Calls the base parameterless constructor, so none of the solution, module or
		/// configuration arguments reach the base class.
		/// </summary>
		public SolutionPropertiesPanel()
		{
			InitializeComponent();
		}

		protected override void Dispose( bool disposing )
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Left empty: the frame and layout are built in load, so they are rebuilt from the current
		/// solution values on every load or refresh.
		/// </summary>
		private void InitializeComponent()
		{
		}

		#region Methods Heritage SolutionPanelBase
		/// <summary>
		/// Chargement de l'écran des propriétés de la solution
		/// </summary>
		public override bool load()
		{
			// Cleared before the frame is created, and the TextChanged handlers are attached only
			// after the frame is filled with its initial text, so prefilling never marks the panel
			// as modified.
			_bModified = false;

			this.label3.Text = _txtHelper.getText("tbcProperties");

			this.icoSol.Image = ((Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "install32.ico", _cfgConfig)).ToBitmap();
            // A fresh frame on each load, prefilled with the solution's current name, label and
            // comment.
            this.wizardFrameNewSol1 = new WizardFrameNewSol(_adxSolution.Name, _adxSolution.Label, _adxSolution.Comment, _solutionCtrl, _cfgConfig);
			// Paired with the ResumeLayout calls below so all property changes are applied in one
			// layout pass rather than one per change.
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
            this.SuspendLayout();
			// 
			// panel2
			// 
			this.panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.panel2.AutoScroll = true;
			this.panel2.DockPadding.All = 3;
			// Removes the frame from a previous load so repeated loads, such as a refresh, do not
			// stack frames in panel2.
			this.panel2.Controls.Clear();
			this.panel2.Controls.Add(this.wizardFrameNewSol1);
			// 
			// wizardFrameNewSol1
			// 
			this.wizardFrameNewSol1.Location = new System.Drawing.Point(0, 0);
			this.wizardFrameNewSol1.Name = "wizardFrameNewSol1";
			this.wizardFrameNewSol1.Size = new System.Drawing.Size(474, 281);
			this.wizardFrameNewSol1.TabIndex = 0;
			// Label and comment share a handler that only sets _bModified; the name box is not
			// wired because it is disabled just below.
			this.wizardFrameNewSol1.txtLabel.TextChanged +=new EventHandler(txtName_TextChanged);
			this.wizardFrameNewSol1.txtComment.TextChanged += new EventHandler(txtName_TextChanged);
			// The name is the key ClickMnuSave uses to find the solution in the server's list, so
			// it cannot be edited here.
			this.wizardFrameNewSol1.txtName.Enabled = false;
			// 
			// SolutionPropertiesPanel
			// 
			this.Name = "SolutionPropertiesPanel";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

			return true;
		}

		/// <summary>
		/// Lancement de l'écran
		/// </summary>
		public override void launch()
		{
		}

		/// <summary>
		/// Libération de l'écran
		/// </summary>
		public override bool release()
		{
			// With no pending edits release is always allowed; otherwise answering anything but
			// Yes returns false and keeps the panel with its edits.
			if (this._bModified)
			{
				if (MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) != DialogResult.Yes)
				{
					return false;
				}
			}

			return true;
		}
		#endregion

		#region Actions Menu et ToolBar
		/// <summary>
		/// Construction des menus
		/// </summary>
		protected override void constructActionMenu()
		{
			ModuleCommons.CMenuEntry mnuSoutionSave = new ModuleCommons.CMenuEntry(_txtHelper.getText("btnSave"), (Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "save16.ico", _cfgConfig));
			mnuSoutionSave.Clicked += new EventHandler(this.ClickMnuSave);
            ModuleCommons.CMenuEntry mnuSep = new ModuleCommons.CMenuEntry();
            mnuSep.Separator = true;

			ModuleCommons.CMenuEntry mnuRefresh = new ModuleCommons.CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
			mnuRefresh.Clicked += new EventHandler(this.refresh_ButtonClick);
            ModuleCommons.CMenuEntry mnuSep2 = new ModuleCommons.CMenuEntry();
            mnuSep2.Separator = true;
            
			ModuleCommons.CMenuEntry mnuHelp = new ModuleCommons.CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpSolution));
			
			// Array order sets the menu order: save, separator, refresh, separator, help.
			this._actionMenu = new ModuleCommons.CMenuEntry[] {mnuSoutionSave, mnuSep, mnuRefresh, mnuSep2, mnuHelp};
		}

		/// <summary>
		/// Construction des toolbars
		/// </summary>
		protected override void contructActionToolBar()
		{
			ModuleCommons.CToolBarButton btnSolutionSave = new ModuleCommons.CToolBarButton((Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "save16.ico", _cfgConfig));
			btnSolutionSave.Clicked += new EventHandler(this.ClickMnuSave);
			btnSolutionSave.ToolTipText = _txtHelper.getText("tipSave");
            btnSolutionSave.Text = _txtHelper.getText("btnSave");
            ModuleCommons.CToolBarButton btnSep = new ModuleCommons.CToolBarButton();
            btnSep.Separator = true;

            ModuleCommons.CToolBarButton btnRefresh = new ModuleCommons.CToolBarButton((Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "refresh16.ico", _cfgConfig));
			btnRefresh.ToolTipText = _txtHelper.getText("tipRefreshSolution");
			btnRefresh.Clicked += new EventHandler(this.refresh_ButtonClick);
            ModuleCommons.CToolBarButton btnSep2 = new ModuleCommons.CToolBarButton();
            btnSep2.Separator = true;

            ModuleCommons.CToolBarButton btnHelp = new ModuleCommons.CToolBarButton((Icon)RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.ICON, "help16.ico", _cfgConfig), new EventHandler(this.HelpSolution));
			btnHelp.ToolTipText = _txtHelper.getText("tipHelp");

			// Same order and same handlers as the action menu, so menu and toolbar behave
			// identically.
			this._actionToolBar = new ModuleCommons.CToolBarButton[] {btnSolutionSave, btnSep, btnRefresh, btnSep2, btnHelp};
		}
		#endregion

		#region Properties
		protected override SolutionScreenType ScreenType
		{
			get { return SolutionScreenType.PROPERTIES; }
		}
		#endregion

		#region Events
		protected override void refresh_ButtonClick (object sender, EventArgs e)
		{
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

			// Reloads only when there are no edits or the user agrees to lose them; answering No
			// leaves the typed values and the flag untouched.
			if (this._bModified)
			{
				if (MessageBox.Show(_txtHelper.getText("msgConfirmAsk"), _txtHelper.getText("titConfirmAsk"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == DialogResult.Yes)
				{
					// load rebuilds the frame from _adxSolution, discarding the typed values and
					// clearing _bModified.
					this.load();
					this.launch();
				}
			}
			else
			{
				this.load();
				this.launch();
			}
		}

		public void ClickMnuSave(object sender, EventArgs e)
		{
			// The server is resolved from the solution's Server value and the configuration.
			Serveur oServeur = BeldeLix.Console.Comm.ServeurProvider.getServeur(_adxSolution.Server, _cfgConfig);

			// When chargeServeur returns false the method ends here with no change and no message.
			if (_solutionCtrl.chargeServeur(oServeur, _cfgConfig))
			{
				// This info alert stays up during the save; each error path below closes it before
				// showing its error box.
				_modSolution.ModuleScopePane.Console.FastDialog.alert(ModuleCommons.IConsoleAlertIcon.Info, _txtHelper.getText("msgSaveSolution"));

				// Opens an admin connection with the host, port and account details taken from the
				// server object.
				AdxAdmin oAdxAdmin = new AdxAdmin(oServeur.getHostName(), oServeur.getPort(), oServeur.getUser(), oServeur.getPwd(), _cfgConfig);
                string Response = oAdxAdmin.connect();
                if (AdxAdmin.CST_RESPONSE_OK != Response)
                {
                    _modSolution.ModuleScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_txtHelper.getText("errConnectAdxAdmin") + "\r\n" + Response, _txtHelper.getText("msgLoadSolList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                CAdxSolutionList oAdxLstSolution = null;
                // The whole list is fetched because the update is written back with
                // setListSolution, which takes the list as a whole.
                Response = oAdxAdmin.getListSolution(out oAdxLstSolution);
                if (AdxAdmin.CST_RESPONSE_OK != Response)
                {
                    _modSolution.ModuleScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_txtHelper.getText("errCanGetListSolution") + "\r\n" + Response, _txtHelper.getText("msgLoadSolList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else if (!oAdxLstSolution.Contains(_adxSolution.Name))
                {
                    _modSolution.ModuleScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(_txtHelper.getText("errCanGetSolution"), _txtHelper.getText("msgLoadSolList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else
                {
                    IAdxSolution oAdxSolution = (IAdxSolution)oAdxLstSolution[_adxSolution.Name];

                    oAdxSolution.Label = wizardFrameNewSol1.txtLabel.Text;
                    oAdxSolution.Comment = wizardFrameNewSol1.txtComment.Text;

                    // Sends the entire list back, with only the edited entry's label and comment
                    // changed.
                    Response = oAdxAdmin.setListSolution(oAdxLstSolution);
                    if (AdxAdmin.CST_RESPONSE_OK != Response)
                    {
                        _modSolution.ModuleScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(_txtHelper.getText("errSaveSolutionList") + "\r\n" + Response, _txtHelper.getText("msgLoadSolList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        // Local values change only after the server accepts the list, so a failed
                        // write leaves the local solution unchanged and _bModified still set.
                        _adxSolution.Label = oAdxSolution.Label;
                        _adxSolution.Comment = oAdxSolution.Comment;
                        // Persists the local solutions and then reloads the scope pane so it shows
                        // the new label and comment.
                        _modSolution.saveSolutions();
                        _solutionScopePane.loadSolution(_adxSolution);
                        // Cleared so a following release or refresh does not ask about edits that
                        // are now saved.
                        _bModified = false;

                    }
                }

                // Reached after every outcome of the list fetch and of the write.
                oAdxAdmin.close();
			}
		}

		private void txtName_TextChanged(object sender, System.EventArgs e)
		{
			_bModified = true;
		}

		public void	HelpSolution(object sender, EventArgs e)
		{
            if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

            RessourceConsole.Help.HelpObject m_oHelp;
			// The help object is loaded as a resource by file name; when it comes back null
			// nothing is shown.
			m_oHelp = (RessourceConsole.Help.HelpObject)(RessourceConsole.RessourceHelper.getResource(RessourceConsole.ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig));

            if (m_oHelp != null)
            {
                m_oHelp.ShowHelpTopic(new System.Windows.Forms.Button(), "CONSOLE/INDEX.htm");
            }
		}
		#endregion
	}
}
