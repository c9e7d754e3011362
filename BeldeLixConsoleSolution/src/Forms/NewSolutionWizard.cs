/*
 * Runs a multi-step wizard that collects an application component, a main runtime component and a
 * database component, then names and saves a new solution built from them. The current step is
 * held in _nEtape, which takes the values 1, 3, 4, 5, 7 and 9. Each setEtape method sets that
 * step, sets the inherited family and type filters, and swaps the control shown in panelContainer
 * between panel2 and three wizard frames. Button2Click moves forward after checking the current
 * step, and Button4Click moves back, both branching on _nEtape. Step 4 forks: a normal database is
 * picked from a list at step 5, while a manual one is described at step 7. Both paths meet at step
 * 9, where the name is checked before saveSolution stores the result.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

using BeldeLix.Console.Solution.Forms.Components;

namespace BeldeLix.Console.Solution.Forms
{
	/// <summary>
	/// Wizard form built on the installation form. The inherited panel2, listView1, the labels and
	/// the buttons are reused at every step, and panelContainer holds either panel2 or one of the
	/// wizard frames at a time.
	/// </summary>
	public class NewSolutionWizard : AdxFrmInstallation
	{
		#region Variables privées
        /// <summary>
        /// Controller that supplies the component lookup delegate, checks solution names, loads
        /// servers and saves the final solution.
        /// </summary>
        protected SolutionCtrl _solCtrl;
        /// <summary>
        /// Application picked at step 1; its name, type, version, server and path feed the database
        /// component and the saved solution.
        /// </summary>
        protected IAdxComponent _compApplication;
        /// <summary>
        /// Main runtime component picked at step 3 and stored unchanged on the saved solution.
        /// </summary>
        protected IAdxComponent _compRuntimeMain;
        /// <summary>
        /// Database component, either picked from the list at step 5 or built from the step 7
        /// entries. Its manualconf entry tells step 9 which frame to remove and which step Back
        /// returns to.
        /// </summary>
        protected IAdxComponent _compDatabase;
        /// <summary>
        /// Normal or manual database choice shown at step 4; created once in the constructor and
        /// reused on every visit.
        /// </summary>
        protected WizardFrameDBAsk wizardFrame1;
        /// <summary>
        /// Manual database entry frame for step 7; a new instance is made each time setEtape7 runs,
        /// and Back from step 9 shows the last one again.
        /// </summary>
        protected WizardFrameDBType wizardFrame2;
        /// <summary>
        /// Name, label and comment frame for step 9; a new instance is made each time setEtape9
        /// runs.
        /// </summary>
        protected WizardFrameNewSol wizardFrame3;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Current wizard step. Only 1, 3, 4, 5, 7 and 9 are used, and any other value makes both
        /// button handlers and getTitres do nothing.
        /// </summary>
        protected int _nEtape = 1;
		#endregion

		#region Constructeurs
        /// <summary>
        /// Sets up the wizard at step 1 with the given controller and configuration. The trace and
        /// text helpers are taken from the configuration before setEtape1 runs, because getTitres
        /// and the title text read _txtHelper.
        /// </summary>
        public NewSolutionWizard(SolutionCtrl pSolCtrl, Config pConfig)
            : base(pConfig)
		{
            _nEtape = 1;
            _cfgConfig = pConfig;
			this._traceHelper = _cfgConfig.MODULETRACE;
			this._txtHelper = RessourceHelper.getText(_cfgConfig);
            _solCtrl = pSolCtrl;

            // Created here rather than at step 4, so a user who goes back and forth keeps the same
            // normal or manual choice.
            wizardFrame1 = new WizardFrameDBAsk(_solCtrl, _cfgConfig);
			this.SuspendLayout();
            setEtape1();

            this.Text = _txtHelper.getText("titNewSolution");
            this.icone.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "solution32new.ico", _cfgConfig)).ToBitmap();

            // Starts with both flags off; _bActive is turned on below only when the reuse setting
            // allows it.
            this._bAlltype = false;
            this._bActive = false;
            // Lets the inherited form ask the solution controller for the components to list for
            // the current family and type.
            this._compDelegate = new GetItemComponentDelegate(_solCtrl.GetItemComponentDelegate);
            this._instType = InstallationType.ITEM;

            // The reuse setting is compared without regard to case, so "true", "On" or "YES" all
            // turn _bActive on. A missing value (null) or any other text leaves it false.
            String sTmp = _cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_APPLICATION_REUSE_ENABLED_KEY));
            if (null != sTmp)
                sTmp = sTmp.ToUpper();
            if ((sTmp == "TRUE") || (sTmp == "ON") || (sTmp == "YES"))
                this._bActive = true;

			this.ResumeLayout(false);		
		}
		#endregion

		#region Constructeur vide

		/// <summary>
		/// Parameterless constructor that runs only InitializeComponent; the controller,
		/// configuration and text helper stay unset, and the step methods and getTitres depend on
		/// them.
		/// </summary>
		public NewSolutionWizard()
		{
			InitializeComponent();
		}
		#endregion

		#region Dispose
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Disposes the designer container only on an explicit dispose, then lets the base form
			// release its own resources.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion

		#region Designer Windows Form
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panelContainer.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.panelfond.SuspendLayout();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.Size = new System.Drawing.Size(230, 21);
            // 
            // textBox2
            // 
            this.textBox2.Size = new System.Drawing.Size(230, 21);
            // 
            // textBox3
            // 
            this.textBox3.Size = new System.Drawing.Size(230, 21);
            // 
            // textBox4
            // 
            this.textBox4.Size = new System.Drawing.Size(230, 21);
            // 
            // NewSolutionWizard
            // 
            this.ClientSize = new System.Drawing.Size(474, 353);
            this.Name = "NewSolutionWizard";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panelContainer.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.panelfond.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

        #region Setter d'étapes

        /// <summary>
        /// Step 1: lists APPLICATION components of any type. The filters and step number are set
        /// before firstForm is called, so it runs with them in place.
        /// </summary>
        public void setEtape1()
        {
            this.SuspendLayout();
            this._strFamilly = new string[] { "APPLICATION" };
            this._strType = null;
            this._nEtape = 1;
            this.firstForm();
            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Step 3: lists RUNTIME components of type MAIN. The titles are refreshed before
        /// secondForm is called, using the step number just set.
        /// </summary>
        public void setEtape3()
        {
            this.SuspendLayout();
            this._strFamilly = new string[] { "RUNTIME" };
            this._strType = new string[] { "MAIN" };
            this._nEtape = 3;

            this.SuspendLayout();
            this.getTitres();
            this.ResumeLayout(false);
            this.secondForm();
            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Step 4: replaces panel2 with wizardFrame1, the normal or manual database choice. The
        /// frame is resized to panelContainer first so it fills the area it is added to.
        /// </summary>
        public void setEtape4()
        {
            this._nEtape = 4;

            this.SuspendLayout();
            this.panelContainer.SuspendLayout();

            this.getTitres();
            this.wizardFrame1.Size = this.panelContainer.Size;

            this.panelContainer.Controls.Remove(this.panel2);
            this.panelContainer.Controls.Add(this.wizardFrame1);

            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Step 5: puts panel2 back in place of wizardFrame1 and lists DATABASE components of any
        /// type. _bActive is forced to true here whatever the reuse setting, and the Back button is
        /// made visible.
        /// </summary>
        public void setEtape5()
        {
            this.SuspendLayout();
            this.panelContainer.SuspendLayout();

            this.panel2.Size = this.panelContainer.Size;

            this.panelContainer.Controls.Remove(this.wizardFrame1);
            this.panelContainer.Controls.Add(this.panel2);

            this._strFamilly = new string[] { "DATABASE" };
            this._strType = null;
            this._bActive = true;
            this._nEtape = 5;

            this.firstForm();
            this.button4.Visible = true;
            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Step 7: builds a new manual database frame from the chosen application's version and the
        /// current platform, and shows it in place of wizardFrame1. It needs _compApplication,
        /// which step 1 sets.
        /// </summary>
        public void setEtape7()
        {
            this._nEtape = 7;

            this.SuspendLayout();
            this.panelContainer.SuspendLayout();

            this.getTitres();
            this.wizardFrame2 = new WizardFrameDBType(this._compApplication.Version, this._strCurrentPlatform, this._solCtrl, this._cfgConfig);
            this.wizardFrame2.Size = this.panelContainer.Size;
            this.panelContainer.Controls.Remove(this.wizardFrame1);
            this.panelContainer.Controls.Add(this.wizardFrame2);

            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Step 9: shows the naming frame. The frame to remove depends on how _compDatabase was
        /// obtained: a manual one (manualconf "True") came from wizardFrame2 at step 7, a listed
        /// one ("False") from panel2 at step 5.
        /// </summary>
        public void setEtape9()
        {
            this._nEtape = 9;
            String sManConf = this._compDatabase.dictionnaryGet("component.database.manualconf");
            // Both ways into this step store "True" or "False" in manualconf, so bool.Parse gets a
            // value it accepts.
            bool bManConf = bool.Parse(sManConf);

            this.SuspendLayout();
            this.panelContainer.SuspendLayout();

            this.getTitres();

            if (bManConf)
                this.panelContainer.Controls.Remove(this.wizardFrame2);
            else
                this.panelContainer.Controls.Remove(this.panel2);

            // Summary line shown to the user, such as the product label, the word for "on" and the
            // server name, for example "<product> on srv01".
            String sAppInfos = ModuleCtrl.getProductLabel(this._compApplication.Type, this._cfgConfig) + " " + this._txtHelper.getText("motOn") + " " + this._compApplication.ServerName;
            this.wizardFrame3 = new WizardFrameNewSol(this._compApplication.Name, sAppInfos, this._solCtrl, this._cfgConfig);
            this.wizardFrame3.Size = this.panelContainer.Size;
            this.panelContainer.Controls.Add(this.wizardFrame3);

            this.panelContainer.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion

        #region Cosmétiques d'IHM
        /// <summary>
        /// Sets the title, description, first label and Next button text for the current step. At
        /// steps 1 and 5, _bFirst picks between the server-name wording and the installs-found
        /// wording; steps 4, 7 and 9 leave label1 untouched, and step 9 renames Next to OK.
        /// </summary>
        protected override void getTitres()
        {
            if (_nEtape == 1)
            {
                if (_bFirst)
                {
                    this.titre.Text = this._txtHelper.getText("titNewSolution");
                    this.description.Text = this._txtHelper.getText("msgNewSolutionStep1");
                    this.label1.Text = this._txtHelper.getText("lblServerName");
                    this.button2.Text = this._txtHelper.getText("btnNext");
                }
                else
                {
                    this.titre.Text = this._txtHelper.getText("titNewSolution");
                    this.description.Text = this._txtHelper.getText("msgNewSolutionStep2");
                    this.label1.Text = this._txtHelper.getText("lblInstallFounded");
                    this.button2.Text = this._txtHelper.getText("btnNext");
                }
            }
            else if (_nEtape == 3)
            {
                this.titre.Text = this._txtHelper.getText("titNewSolution");
                this.description.Text = this._txtHelper.getText("msgNewSolutionStep3");
                this.label1.Text = this._txtHelper.getText("lblInstallFounded");
                this.button2.Text = this._txtHelper.getText("btnNext");
            }
            else if (_nEtape == 4)
            {
                this.titre.Text = this._txtHelper.getText("titNewSolution");
                this.description.Text = this._txtHelper.getText("msgNewSolutionStep4");
                this.button2.Text = this._txtHelper.getText("btnNext");
            }
            else if (_nEtape == 5) 
            {
                if (_bFirst)
                {
                    this.titre.Text = this._txtHelper.getText("titNewSolution");
                    this.description.Text = this._txtHelper.getText("msgNewSolutionStep5");
                    this.button2.Text = this._txtHelper.getText("btnNext");
                    this.label1.Text = this._txtHelper.getText("lblServerName");
                }
                else
                {
                    this.titre.Text = this._txtHelper.getText("titNewSolution");
                    this.description.Text = this._txtHelper.getText("msgNewSolutionStep6");
                    this.button2.Text = this._txtHelper.getText("btnNext");
                    this.label1.Text = this._txtHelper.getText("lblInstallFounded");
                }
            }
            else if (_nEtape == 7)
            {
                this.titre.Text = this._txtHelper.getText("titNewSolution");
                this.description.Text = this._txtHelper.getText("msgNewSolutionStep7");
                this.button2.Text = this._txtHelper.getText("btnNext");
            }
            else if (_nEtape == 9)
            {
                this.titre.Text = this._txtHelper.getText("titNewSolution");
                this.description.Text = this._txtHelper.getText("msgNewSolutionStep9");
                this.button2.Text = this._txtHelper.getText("btnOk");
            }
        }
        #endregion

        #region Noeud de commandes
        /// <summary>
        /// Back button: moves to the previous step for the current _nEtape. Each branch puts back
        /// the control that the step being left had removed from panelContainer.
        /// </summary>
        protected override void Button4Click(object sender, EventArgs e)
        {
            if (_nEtape == 1)
            {
                // At step 1 there is no earlier step, so the first form is just shown again.
                this.firstForm();
            }
            else if (_nEtape == 3)
            {
                // Back from the runtime list goes to the application list: the filters are reset
                // to APPLICATION before the titles and secondForm run.
                this._strFamilly = new string[] { "APPLICATION" };
                this._strType = null;
                this._nEtape = 1;

                this.SuspendLayout();
                this.getTitres();
                this.ResumeLayout(false);

                this.secondForm();
            }
            else if (_nEtape == 4)
            {
                // Back from the database choice: panel2 is put back in place of wizardFrame1
                // before setEtape3 lists the runtimes again.
                this._nEtape = 3;

                this.SuspendLayout();
                this.panelContainer.SuspendLayout();

                this.getTitres();
                this.panel2.Size = this.panelContainer.Size;

                this.panelContainer.Controls.Remove(this.wizardFrame1);
                this.panelContainer.Controls.Add(this.panel2);
                
                this.panelContainer.ResumeLayout(false);
                this.ResumeLayout(false);

                this.setEtape3();
            }
            else if (_nEtape == 5)
            {
                // Back from the database list: in the first phase it returns to the step 4 choice
                // and turns _bActive off again, undoing what setEtape5 set; otherwise the first
                // form of step 5 is shown again.
                if (this._bFirst)
                {
                    this._bActive = false;
                    this.setEtape4();
                }
                else
                {
                    this.SuspendLayout();
                    this.firstForm();
                    this.button4.Visible = true;
                    this.ResumeLayout(false);
                }
            }
            else if (_nEtape == 7)
            {
                // Back from manual entry: _nEtape is set to 4 and panel2 replaces wizardFrame2,
                // then setEtape4 swaps panel2 for wizardFrame1, so the step 4 choice is shown with
                // its earlier selection.
                this._nEtape = 4;

                this.SuspendLayout();
                this.panelContainer.SuspendLayout();

                this.getTitres();
                this.panel2.Size = this.panelContainer.Size;
                
                this.panelContainer.Controls.Remove(this.wizardFrame2);
                this.panelContainer.Controls.Add(this.panel2);
                
                this.panelContainer.ResumeLayout(false);
                this.ResumeLayout(false);

                this.setEtape4();
            }
            else if (_nEtape == 9)
            {
                // Back from the naming step reads manualconf again to decide whether the user came
                // through step 7 or step 5.
                String sManConf = this._compDatabase.dictionnaryGet("component.database.manualconf");
                bool bManConf = bool.Parse(sManConf);

                this.SuspendLayout();
                this.panelContainer.SuspendLayout();

                this.panelContainer.Controls.Remove(this.wizardFrame3);

                // Manual path: the existing wizardFrame2 is shown again with its entries kept,
                // rather than a new frame.
                if (bManConf)
                {
                    this._nEtape = 7;
                    this.wizardFrame2.Size = this.panelContainer.Size;
                    this.panelContainer.Controls.Add(this.wizardFrame2);
                }
                else
                {
                    this._nEtape = 5;
                   this.panel2.Size = this.panelContainer.Size;
                    this.panelContainer.Controls.Add(this.panel2);
                }
                // Titles are refreshed after _nEtape changes so they match the step being returned
                // to.
                this.getTitres();

                this.panelContainer.ResumeLayout(false);
                this.ResumeLayout(false);
            }
        }

		/// <summary>
		/// Next or OK button: checks the current step's input and moves on, or at step 9 checks the
		/// name and saves the solution. A missing list selection shows a message and the step stays
		/// the same.
		/// </summary>
		protected override void Button2Click(object sender, EventArgs e)
		{
            if (_nEtape == 1)
            {
                // In the first phase of step 1 the inherited handler runs; only in the second
                // phase is a selected application taken from the list.
                if (this._bFirst)
                {
                    base.Button2Click(sender, e);
                }
                else if (this.listView1.SelectedIndices.Count > 0)
                {
                    // Each list item's Tag holds its component, so the first selected item gives
                    // the chosen application.
                    this._compApplication = (IAdxComponent) this.listView1.SelectedItems[0].Tag;
                    setEtape3();
                }
                else
                {
                    MessageBox.Show(this._txtHelper.getText("msgSelectConfCompo"), this._txtHelper.getText("titCompoChoice"));
                }
            }
            else if (_nEtape == 3)
            {
                if (this.listView1.SelectedIndices.Count > 0)
                {
                    this._compRuntimeMain = (IAdxComponent) this.listView1.SelectedItems[0].Tag;
                    this.setEtape4();
                }
                else
                {
                    MessageBox.Show(this._txtHelper.getText("msgSelectConfCompo"), this._txtHelper.getText("titCompoChoice"));
                }
            }
            else if (_nEtape == 4)
            {
                // The radio button picked at step 4 decides the path: normal goes to the list at
                // step 5, anything else to manual entry at step 7.
                if (wizardFrame1.radioBaseNorm.Checked)
                {
                    this.setEtape5();
                }
                else
                {
                    this.setEtape7();
                }
            }
            else if (_nEtape == 5)
            {
                if (this._bFirst)
                {
                    base.Button2Click(sender, e);
                }
                else if (this.listView1.SelectedIndices.Count > 0)
                {
                    this._compDatabase = (IAdxComponent) this.listView1.SelectedItems[0].Tag;

                    // A SQLSERVER database is refused when the current platform is UNIX; the user
                    // stays on step 5 to pick another.
                    if ((this._strCurrentPlatform == ConfigCST.CST_UNIX) && (this._compDatabase.Type == "SQLSERVER"))
                    {
                        MessageBox.Show(this._txtHelper.getText("errDBTypSQLUnix"), this._txtHelper.getText("titNewSolution"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        // Sets manualconf to "False" whether or not the key exists, so steps 9 and
                        // Back know this database came from the list.
                        if (!this._compDatabase.dictionnaryContainsKey("component.database.manualconf"))
                            this._compDatabase.dictionnaryAdd("component.database.manualconf", Boolean.FalseString);
                        else
                            this._compDatabase.dictionnarySet("component.database.manualconf", Boolean.FalseString);
                        this.setEtape9();
                    }
                }
                else
                {
                    MessageBox.Show(this._txtHelper.getText("msgSelectConfCompo"), this._txtHelper.getText("titCompoChoice"));
                }
            }
            else if (_nEtape == 7)
            {
                // Server, database software path and database files path are required, checked in
                // that order, and only the first empty one is reported.
                if (this.wizardFrame2.tbServer.Text == "")
                {
                    MessageBox.Show(this._txtHelper.getText("errServerNameRequire"), this._txtHelper.getText("titNewSolution"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else if (this.wizardFrame2.tbSGBD.Text == "")
                {
                    MessageBox.Show(this._txtHelper.getText("errSGBDPathRequire"), this._txtHelper.getText("titNewSolution"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else if (this.wizardFrame2.tbDatabase.Text == "")
                {
                    MessageBox.Show(this._txtHelper.getText("errDataBaseFilesPathRequire"), this._txtHelper.getText("titNewSolution"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else
                {
                    // Any database type other than "ORACLE" is built as a SQL Server component.
                    if (this.wizardFrame2.cbTypeDB.Text == "ORACLE")
                        this._compDatabase = this.getComponentOracleDeco();
                    else
                        this._compDatabase = this.getComponentSQLServerDeco();

                    setEtape9();
                }
            }
            else if (_nEtape == 9)
            {
                // Force-import setting, compared in upper case; ON, TRUE or YES skips the question
                // about a name already known locally.
                String sForceImportE = _cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCEIMPORT_ENABLED_KEY));
                if (null != sForceImportE)
                    sForceImportE = sForceImportE.ToUpper();

                // The name rule is applied by the controller; a rejected name stops here with an
                // error.
                if (!_solCtrl.checkSolutionName(this.wizardFrame3.txtName.Text, _cfgConfig))
                {
                    MessageBox.Show(this._txtHelper.getText("errSolutionName"), this._txtHelper.getText("titNewSolution"),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else if (_solCtrl.ModuleSolution.getSolutionList().Contains(wizardFrame3.txtName.Text) && sForceImportE != "ON" && sForceImportE != "TRUE" && sForceImportE != "YES" &&
                    MessageBox.Show(this._txtHelper.getText("errIdentifiantExist"), this._txtHelper.getText("titNewSolution"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                {
                }
                else
                {
                    // The server is looked up by the application's server name and must load
                    // before its solution list can be read.
                    Serveur serv = ServeurProvider.getServeur(this._compApplication.ServerName, _cfgConfig);
                    if (!_solCtrl.chargeServeur(serv, _cfgConfig))
                    {
                        MessageBox.Show(this._txtHelper.getText("errCantVerifySolutionList"), this._txtHelper.getText("titNewSolution"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        Cursor.Current = Cursors.WaitCursor;

                        // Opens an admin connection with the server's host, port and credentials,
                        // reads its solution list, and closes the connection before the result is
                        // checked.
                        AdxAdmin serverAdmin = new AdxAdmin(serv.getHostName(), serv.getPort(), serv.getUser(), serv.getPwd(), this._cfgConfig);
                        CAdxSolutionList solutionList = null;
                        String sError = serverAdmin.getListSolution(out solutionList);
                        serverAdmin.close();

                        // Any response other than the OK value is shown to the user next to the
                        // error text.
                        if (sError != AdxServeur.CST_RESPONSE_OK)
                        {
                            Cursor.Current = Cursors.Default;
                            MessageBox.Show(this._txtHelper.getText("errCanGetListSolution") + "\n" + sError, this._txtHelper.getText("titNewSolution"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                        else
                        {
                            // Checks the server's list for an exact, case-sensitive match with the
                            // entered name.
                            bool bExist = false;
                            foreach (IAdxSolution sol in solutionList.Values)
                            {
                                if (sol.Name == this.wizardFrame3.txtName.Text)
                                {
                                    bExist = true;
                                    break;
                                }
                            }

                            // The same variable now holds the force-create setting, which plays
                            // the same role for a name already on the server.
                            sForceImportE = _cfgConfig.getValue(_cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCECREATE_ENABLED_KEY));
                            if (null != sForceImportE)
                                sForceImportE = sForceImportE.ToUpper();

                            // Saves when the name is new on the server, force-create is on, or the
                            // user answers Yes. The question is shown only when the first two
                            // fail.
                            if (!bExist || sForceImportE == "ON" || sForceImportE == "TRUE" || sForceImportE == "YES" ||
                                MessageBox.Show(this._txtHelper.getText("errIdentifiantExistServer"), this._txtHelper.getText("titNewSolution"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                            {
                                // Enregistre la solution
                                if (this.saveSolution())
                                {
                                    // Setting DialogResult to OK closes the modal wizard; if the
                                    // save fails the form stays open at step 9.
                                    Cursor.Current = Cursors.Default;
                                    this.DialogResult = DialogResult.OK;
                                }
                            }

                            // Restores the cursor on every path after the server list was read,
                            // including when saving is skipped or fails.
                            Cursor.Current = Cursors.Default;
                        }
                    }
                }
            }
		}

        /// <summary>
        /// Builds a solution of the application's type from the three chosen components and the
        /// step 9 name, label and comment, and saves it through the controller. Server and
        /// configuration path come from the application component.
        /// </summary>
        public bool saveSolution()
        {
            IAdxSolution solution = CAdxSolutionFactory.getAdxSolutionFromType(_compApplication.Type, true, this._cfgConfig);

            solution.Name = this.wizardFrame3.txtName.Text;
            solution.Label = this.wizardFrame3.txtLabel.Text;
            solution.Comment = this.wizardFrame3.txtComment.Text;

            solution.Type = this._compApplication.Type;
            solution.Server = this._compApplication.ServerName;
            solution.ConfigPath = this._compApplication.Path;

            solution.ComponentApplication = _compApplication;
            solution.ComponentDatabase = _compDatabase;
            solution.ComponentRuntimeMain = _compRuntimeMain;

            bool bRes = _solCtrl.saveSolution(solution, true, this._cfgConfig);

            // SelectedObject is set only when the save succeeds, so a caller reading it after OK
            // gets the saved solution.
            if (bRes)
            {
                this.SelectedObject = solution;
                return true;
            }
            return bRes;
        }

        /// <summary>
        /// Builds an Oracle database component from the step 7 entries. The name is the application
        /// name plus "_DATABASE", the server name is lower-cased, and the version is the
        /// application's.
        /// </summary>
        public IAdxComponent getComponentOracleDeco()
        {
            String sServer = this.wizardFrame2.tbServer.Text;
            String sType = this.wizardFrame2.cbTypeDB.Text;
            String sOSType = this.wizardFrame2.cbTypeOS.Text;
            String sSGBD = this.wizardFrame2.tbSGBD.Text;
            String sDatabase = this.wizardFrame2.tbDatabase.Text;
            String sDBVersion = this.wizardFrame2.cbDBVer.Text;

            // Path separator follows the chosen operating system: "/" for UNIX and "\" otherwise.
            // For example, "/u01/db" on UNIX gives "/u01/db/data" below.
            String sFs = "\\";
            if (sOSType == ConfigCST.CST_UNIX)
                sFs = "/";

            IAdxComponent component = CAdxComponentFactory.getAdxComponentFromType("DATABASE", true, this._cfgConfig);
            component.Name = this._compApplication.Name + "_DATABASE";
            component.Family = "DATABASE";
            component.Type = "ORACLE";
            component.ServerName = sServer.ToLower();
            component.Version = this._compApplication.Version;
            component.Status = CAdxComponentStatus.ACTIVE;

            component.dictionnaryAdd("component.database.path", sDatabase);
            component.dictionnaryAdd("component.database.platform", sOSType);
            // Marks the component as manually configured, which steps 9 and Back read to find the
            // step 7 frame.
            component.dictionnaryAdd("component.database.manualconf", Boolean.TrueString);

            // dbsver defaults to "2"; only "11gR1" changes it to "1". "10g", "9i", "11gR1" and
            // "11g" map to dbver 10, 9, 11 and 11, and any other text adds no dbver entry.
            component.dictionnaryAdd("database.software.dbsver", "2");
            if (sDBVersion == "10g")
            {
                component.dictionnaryAdd("database.software.dbver", "10");
            }
            else if (sDBVersion == "9i")
            {
                component.dictionnaryAdd("database.software.dbver", "9");
            }
            else if (sDBVersion == "11gR1")
            {
                component.dictionnaryAdd("database.software.dbver", "11");
                component.dictionnarySet("database.software.dbsver", "1");
            }
            else if (sDBVersion == "11g")
            {
                component.dictionnaryAdd("database.software.dbver", "11");
            }

            component.dictionnaryAdd("database.software.dbhome", sSGBD);

            // Each working directory is a fixed subfolder of the database files path, joined with
            // the separator chosen above; tmp and undo share the system folder.
            component.dictionnaryAdd("database.adonix.dbdirtra", sDatabase + sFs + "traces");
            component.dictionnaryAdd("database.adonix.oradiridx", sDatabase + sFs + "index");
            component.dictionnaryAdd("database.adonix.oradirdat", sDatabase + sFs + "data");
            component.dictionnaryAdd("database.adonix.oradirlog1", sDatabase + sFs + "log1");
            component.dictionnaryAdd("database.adonix.oradirlog2", sDatabase + sFs + "log2");
            component.dictionnaryAdd("database.adonix.oradirscr", sDatabase + sFs + "scripts");
            component.dictionnaryAdd("database.adonix.oradirsys", sDatabase + sFs + "system");
            component.dictionnaryAdd("database.adonix.oradirtmp", sDatabase + sFs + "system");
            component.dictionnaryAdd("database.adonix.oradirundo", sDatabase + sFs + "system");
            component.dictionnaryAdd("database.adonix.oradirdmp", sDatabase + sFs + "dump");

            return component;
        }

        /// <summary>
        /// Builds a SQL Server database component from the step 7 entries, with the same naming,
        /// server and version rules as the Oracle one.
        /// </summary>
        public IAdxComponent getComponentSQLServerDeco()
        {
            String sServer = this.wizardFrame2.tbServer.Text;
            String sType = this.wizardFrame2.cbTypeDB.Text;
            String sOSType = this.wizardFrame2.cbTypeOS.Text;
            String sSGBD = this.wizardFrame2.tbSGBD.Text;
            String sDatabase = this.wizardFrame2.tbDatabase.Text;
            String sDBVersion = this.wizardFrame2.cbDBVer.Text;

            IAdxComponent component = CAdxComponentFactory.getAdxComponentFromType("DATABASE", true, this._cfgConfig);
            component.Name = this._compApplication.Name + "_DATABASE";
            component.Family = "DATABASE";
            component.Type = "SQLSERVER";
            component.ServerName = sServer.ToLower();
            component.Version = this._compApplication.Version;
            component.Status = CAdxComponentStatus.ACTIVE;
            component.dictionnaryAdd("component.database.path", sDatabase);
            component.dictionnaryAdd("component.database.platform", sOSType);
            component.dictionnaryAdd("component.database.manualconf", Boolean.TrueString);

            // Versions "2000", "2005" and "2008" map to dbver 8, 9 and 10; any other text,
            // including an empty one, gives 11.
            if (sDBVersion == "2000")
            {
                component.dictionnaryAdd("database.software.dbver", "8");
            }
            else if (sDBVersion == "2005")
            {
                component.dictionnaryAdd("database.software.dbver", "9");
            }
            else if (sDBVersion == "2008")
            {
                component.dictionnaryAdd("database.software.dbver", "10");
            }
            else
            {
                component.dictionnaryAdd("database.software.dbver", "11");
            }

            component.dictionnaryAdd("database.software.dbsver", "2");
            component.dictionnaryAdd("database.software.dbhome", sSGBD);

            // Subfolders are always joined with a backslash, whatever operating system was chosen;
            // for example "D:\db" gives "D:\db\data".
            component.dictionnaryAdd("database.adonix.dbdirtra", sDatabase + "\\traces");
            component.dictionnaryAdd("database.adonix.sqldirdat", sDatabase + "\\data");
            component.dictionnaryAdd("database.adonix.sqldirlog", sDatabase + "\\logs");
            component.dictionnaryAdd("database.adonix.sqldirscr", sDatabase + "\\scripts");

            return component;
        }
		#endregion
    }
}
