/*
 * Runs a multi-step dialog that picks a source solution and folder on another server, then gathers
 * the export and import settings for copying that folder into the solution given to the
 * constructor. _nEtape holds the current step. Each setEtapeN method puts one composite frame
 * (panel2 for step 2) into panelContainer, and Button2Click and Button4Click move forward and back
 * by checking the current step and calling the next setter. Step 1 leads to 2 (a server typed in
 * by hand, turned into a solution by createSolV130) or to 6 (a solution picked from a list). Both
 * paths then go 3, 4, 5, 7, and the razN methods clear what later steps gathered whenever an
 * earlier choice changes. Step 7 ends with DialogResult.OK, after which the caller reads the
 * choices through the read-only properties.
 */
#region Using
using System;
using System.ComponentModel;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using log4net;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using SolFrm = BeldeLix.Console.Solution.Forms.Components;
#endregion

namespace BeldeLix.Console.Solution.Forms
{
	/// <summary>
	/// Description résumée de DistantFolderWizard.
	/// </summary>
    public class DistantFolderWizard : BeldeLix.Console.CommonControls.AdxFrmInstallation
    {
        #region Propriétés internes

        /// <summary>
        /// Controller shared with every frame; it loads folder lists and solutions, reads remote
        /// registry values and supplies the item delegate.
        /// </summary>
        protected SolutionCtrl _solCtrl;
        /// <summary>
        /// True while the step-2 path is in use and false on the step-6 path. Button2Click compares
        /// it with the step-1 choice to decide whether everything gathered later must be cleared,
        /// and CheckRuntime uses it to pick SadFsqV130 or SadFsq.
        /// </summary>
        protected bool _bV130;
        /// <summary>
        /// Starts true. Step 5 sets it to false for the radio1 choice and true otherwise, raz5 sets
        /// it to false, and setEtape7 reads it to decide whether checkBox9 may be enabled.
        /// </summary>
        protected bool _bUseDBImp = true;

        /// <summary>
        /// Folder list of the destination solution; read in the constructor to find the parent
        /// folder and at step 7 to warn when a new folder ID already exists.
        /// </summary>
        protected XmlDocument _xmlFoders;
        /// <summary>
        /// Solution passed to the constructor; its runtime port and server name are used for the
        /// login test at step 7, and SolAdxDest returns it.
        /// </summary>
        protected BeldeLix.Console.AdxComponents.IAdxSolution _solAdxSolSrc;
        /// <summary>
        /// Source solution chosen at step 6 or built by createSolV130 at step 2; every step from 3
        /// on reads it, and SolAdxSrc returns it.
        /// </summary>
        protected BeldeLix.Console.AdxComponents.IAdxSolution _solSelected;
        /// <summary>
        /// Set only when going back from step 3, to the solution that was selected there.
        /// </summary>
        protected BeldeLix.Console.AdxComponents.IAdxSolution _solOldSelected;

        /// <summary>
        /// Host, port, user and password of the last step-2 pass that succeeded; Button2Click
        /// compares them with the text boxes to tell whether steps 3 to 7 must be reset.
        /// </summary>
        protected string _strHostname;
        protected string _strHostport;
        protected string _strHostuser;
        protected string _strHostpwd;

        /// <summary>
        /// Folder confirmed at step 3; it is also the default destination folder name (FolderDest)
        /// and prefills textBox9 at step 7.
        /// </summary>
        protected string _strFolder;
        /// <summary>
        /// Historical folder from step 4, or null when the user asked for none.
        /// </summary>
        protected string _strFolderHisto;
        /// <summary>
        /// Step-5 results: the folder and the schema-only flag come from wizardFrame5 on the radio1
        /// choice; the radio2 choice leaves the folder null and sets the flag to true.
        /// </summary>
        protected string _strFolderSVG;
        protected bool _bOnlySchema = false;
        
        /// <summary>
        /// Cleared by raz5 together with the other step-5 values.
        /// </summary>
        protected string _strSGBDUser;
        protected string _strSGBDPwd;

        /// <summary>
        /// ID and first language of the destination's parent folder, found in the constructor; step
        /// 7 opens a test connection on this folder.
        /// </summary>
        protected string _strParentFolder;
        protected string _strParentFolderLang;

        // Controles composites
        protected SolFrm.WizardFrameSolVer wizardFrame1;
        /// <summary>
        /// One frame per step: frame 1 for step 1, frame 2 for step 6, frame 3 for step 3, frame 4
        /// for step 4, frame 5 for step 5 and frame 7 for step 7. Step 2 uses the inherited panel2.
        /// </summary>
        protected SolFrm.WizardFrameSolList wizardFrame2;
        protected SolFrm.WizardFrameFoldList wizardFrame3;
		protected SolFrm.WizardFrameHisto wizardFrame4;
		protected SolFrm.WizardFrameTypExp wizardFrame5;
		protected SolFrm.WizardFrameTypImp wizardFrame7;

		private System.ComponentModel.IContainer components;
		#endregion
		#region Constructeur

        /// <summary>
        /// Current step, from 1 to 7; getTitres builds resource keys from it, and both button
        /// handlers switch on it.
        /// </summary>
        protected int _nEtape = 1;

        // Constructeur de la version "réelle"
        public DistantFolderWizard(BeldeLix.Console.AdxComponents.IAdxSolution psolAdxSol, XmlDocument pxmlFoders, SolutionCtrl pSolCtrl, Config pConfig)
            : base(pConfig)
        {
            // All fields and frames must exist before setEtape1 runs at the end, because it reads
            // _txtHelper and wizardFrame1.
            _solAdxSolSrc = psolAdxSol;
            _cfgConfig = pConfig;
            _traceHelper = pConfig.MODULETRACE;
            _txtHelper = RessourceHelper.getText(pConfig);
            _solCtrl = pSolCtrl;
            _xmlFoders = pxmlFoders;
            wizardFrame1 = new SolFrm.WizardFrameSolVer(_solCtrl, pConfig);
            wizardFrame2 = new SolFrm.WizardFrameSolList(_solCtrl, pConfig);
            wizardFrame3 = new SolFrm.WizardFrameFoldList(_solCtrl, pConfig);
			// Created without a source solution or folder; setEtape4 assigns both from the later
			// choices.
			wizardFrame4 = new SolFrm.WizardFrameHisto(null, null, _solCtrl, pConfig);
            wizardFrame5 = new SolFrm.WizardFrameTypExp(psolAdxSol, _solCtrl, pConfig);
			wizardFrame7 = new SolFrm.WizardFrameTypImp(psolAdxSol, _solCtrl, pConfig);
			this.Text = _txtHelper.getText("titDistantFolder");
            icone.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "netflds32.ico", pConfig)).ToBitmap();
            _bAlltype = false;
            _bActive = false;
            // Delegate taken from the shared controller and handed to the base form.
            _compDelegate = new GetItemComponentDelegate(_solCtrl.GetItemComponentDelegate);
            _instType = InstallationType.INST_BASE;
			// Picks the parent folder as the ACTUAL folder that has neither a MOTH1 nor a HIST
			// attribute; if several match, the last one in document order wins.
			XmlNodeList nodeList = _xmlFoders.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
			string strId;
            foreach (XmlNode node in nodeList) 
			{
				strId = node.Attributes["ID"].InnerText;
				if (node.Attributes["MOTH1"]==null && node.Attributes["HIST"]==null)
				{
					_strParentFolder = strId;
					// Only the first entry of the semicolon-separated LANGS text is kept; for
					// example "FRA;ENG" gives "FRA".
					_strParentFolderLang = node.SelectSingleNode("./LANGS").InnerText.Split(new Char[]{';'})[0];
				}
			}
			// The dialog always opens on step 1.
			setEtape1();
        }
		#endregion
		#region Méthodes statiques	
		#endregion
		#region Méthodes internes

		/// <summary>
		/// Only calls InitializeComponent; the frames, _txtHelper and _solCtrl stay null, so no
		/// setEtape method can run on an instance built this way.
		/// </summary>
		public DistantFolderWizard()
		{
			// Requis pour la prise en charge du concepteur Windows Forms
			InitializeComponent();
		}

		/// <summary>
		/// Nettoyage des ressources utilisées.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Releases the designer container only on an explicit dispose; the base class always
			// gets the call.
			if( disposing && components != null )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		#endregion
		#region Méthodes Windows Form Designer
		/// <summary>
		/// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
		/// le contenu de cette méthode avec l'éditeur de code.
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
			// DistantFolderWizard
			// 
			this.ClientSize = new System.Drawing.Size(474, 353);
			this.Name = "DistantFolderWizard";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.panelContainer.ResumeLayout(false);
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			this.panelfond.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		#region Gestionnaires d'évenements
		#endregion
		#region Méthodes Externes

        // Configuration du controle en vue de l'étape 1
		public void setEtape1()
		{
            // The step number must be set before getTitres, which builds its resource keys from
            // it.
            _nEtape = 1;
            // Layout is suspended while the old frame is removed and the new one is added, so the
            // form lays out once on resume.
            this.SuspendLayout();
			panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            getTitres();
            // Controle composite
			wizardFrame1.Size = panelContainer.Size;
            wizardFrame1.Dock = DockStyle.Fill;
            wizardFrame1.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame1);
			panelContainer.ResumeLayout(false);
            // Back is hidden on step 1 because Button4Click has no branch for it.
            button4.Visible = false;
            this.ResumeLayout(false);

            // Repaints at once instead of waiting for the message loop.
            this.Update();
		}

        // Configuration du controle en vue de l'étape 2
        public void setEtape2()
        {
            // Marks the step-2 path; Button2Click later compares this flag with the step-1 choice.
            _nEtape = 2;
            _bV130 = true;
            this.SuspendLayout();
            panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            this._strFamilly = new string[] { "APPLICATION" };
            this._strType = null;
            // Shows the inherited connection panel (textBox1 to textBox4) instead of a composite
            // frame.
            panel2.Location = new System.Drawing.Point(0, 0);
            panel2.Size = panelContainer.Size;
            panel2.Dock = DockStyle.Fill;
            panel2.Invalidate(true);
            panelContainer.Controls.Add(panel2);
            panelContainer.ResumeLayout(false);
            // checkBox2 decides, in Button2Click, whether an AdxServeur with password or a plain
            // Serveur is registered.
            checkBox2.Visible = true;
            button4.Visible = true;
            this.ResumeLayout(false);
            base.firstForm();
            // Back is made visible again after base.firstForm, so it ends up visible whatever that
            // call changed.
            button4.Visible = true;
            this.Update();
        }

        // Configuration du controle en vue de l'étape 6
        public void setEtape6()
        {
            // Marks the list path, so a later switch to step 2 from step 1 triggers the resets.
            _nEtape = 6;
            _bV130 = false;
            this.SuspendLayout();
            panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            getTitres();
            // Controle composite
            wizardFrame2.Dock = DockStyle.Fill;
            wizardFrame2.Size = panelContainer.Size;
            wizardFrame2.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame2);
            panelContainer.ResumeLayout(false);
            button4.Visible = true;
            this.ResumeLayout(false);

            this.Update();
        }

        // Configuration du controle en vue de l'étape 3
        public void setEtape3()
        {
            // The folder list is fetched only while no folder is selected, so coming back from
            // step 4 keeps the list and the selection; raz3 puts the frame back into its waiting
            // state.
            _nEtape = 3;
            this.SuspendLayout();
			panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            getTitres();
            // Controle composite
            wizardFrame3.Dock = DockStyle.Fill;
			wizardFrame3.Size = panelContainer.Size;
			wizardFrame3.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame3);
			panelContainer.ResumeLayout(false);
            button4.Visible = true;
			this.ResumeLayout(false);
            if (wizardFrame3.SelectedFolder == null)
            {
                XmlDocument xmlFoldersDest = null;
                // Solutions whose application version starts with "V13" (for example "V130" from
                // createSolV130) get their folders through ChargeFoldersListV130; the rest,
                // including a solution with no application component, go through
                // ChargeFoldersListFromAdxAdmin.
                if (_solSelected.ComponentApplication != null && _solSelected.ComponentApplication.Version.StartsWith("V13"))
                {
                    xmlFoldersDest = _solCtrl.ChargeFoldersListV130(_solSelected, _cfgConfig);
                }
                else
                {
                    xmlFoldersDest = _solCtrl.ChargeFoldersListFromAdxAdmin(_solSelected, _cfgConfig);
                }
                if (xmlFoldersDest != null)
                {
                    // Historical folders (HIST='1') are removed, so only ordinary folders can be
                    // chosen as a source.
                    XmlNodeList lstFoldHist = xmlFoldersDest.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER[@HIST='1']");
                    foreach (XmlNode nodeHistTmp in lstFoldHist)
                    {
                        nodeHistTmp.ParentNode.RemoveChild(nodeHistTmp);
                    }

                    // The fixed IDs below are searched anywhere in the document, and only the
                    // first match for each ID is removed.
                    XmlNode nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='PAIE']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);
                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='PAYE']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);

                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='X3']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);
                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='ABELX3']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);
                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='GX']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);

                    // PARAM and APL are also refused as new folder names at step 7.
                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='PARAM']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);
                    nodeFoldDelete = xmlFoldersDest.SelectSingleNode("//FOLDER[@ID='APL']");
                    if (nodeFoldDelete != null) nodeFoldDelete.ParentNode.RemoveChild(nodeFoldDelete);

                    // When the loader returns null, nothing is loaded and the frame keeps its
                    // current content.
                    wizardFrame3.LoadFolderList(xmlFoldersDest);
                }
            }
            this.Update();
		}
        
		// Configuration du controle en vue de l'étape 4
		public void setEtape4()
		{
            // Both branches give frame 4 the source solution and folder. Only the non-V13 branch
            // disables the frame's first button and its first two text boxes, and it tries to
            // prefill the historical folder.
            _nEtape = 4;
            this.SuspendLayout();
			panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            getTitres();
            // Controle composite
            wizardFrame4.Dock = DockStyle.Fill;
			wizardFrame4.Size = panelContainer.Size;
			wizardFrame4.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame4);
			panelContainer.ResumeLayout(false);
            button4.Visible = true;
			this.ResumeLayout(false);
            // Needs a selected solution that has an application component; steps 2, 6 and 3 ensure
            // a solution is selected.
            if (_solSelected.ComponentApplication.Version.StartsWith("V13"))
            {
                wizardFrame4.SolutionSrc = _solSelected;
                wizardFrame4.FolderSrc = wizardFrame3.SelectedFolder;
            }
            else
            {
                wizardFrame4.SolutionSrc = _solSelected;
                wizardFrame4.FolderSrc = wizardFrame3.SelectedFolder;

                wizardFrame4.button1.Enabled = false;
                wizardFrame4.textBox1.Enabled = false;
                wizardFrame4.textBox2.Enabled = false;

                // The folder list is fetched again here rather than reused from setEtape3, whose
                // copy had its historical folders removed.
                XmlDocument xmlFoldersDest = _solCtrl.ChargeFoldersListFromAdxAdmin(_solSelected, _cfgConfig);
                if (xmlFoldersDest != null)
                {
                    // HIST is an attribute but ORIGINE is a child element. With "DEMO" selected,
                    // the query finds the historical folder whose ORIGINE text is DEMO, and that
                    // folder's ID goes into textBox3.
                    XmlNode node = xmlFoldersDest.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@HIST='1' and ORIGINE='" + wizardFrame3.SelectedFolder + "']");
                    if (node != null)
                    {
                        // When no historical folder matches, textBox3 and label4 keep their
                        // previous content.
                        wizardFrame4.textBox3.Text = node.Attributes["ID"].InnerText;
                        wizardFrame4.label4.Text = _txtHelper.getText("msgHistoFolderOk");
                    }
                }

            }
            this.Update();
		}
        
        // Configuration du controle en vue de l'étape 5 - Export
		public void setEtape5()
		{
			_nEtape = 5;
            // The frame gets the source solution before it is shown.
            wizardFrame5.AdxSolSrc = _solSelected;
            this.SuspendLayout();
			panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            getTitres();
            // Controle composite
            wizardFrame5.Dock = DockStyle.Fill;
			wizardFrame5.Size = panelContainer.Size;
			wizardFrame5.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame5);
			panelContainer.ResumeLayout(false);
            button4.Visible = true;
			this.ResumeLayout(false);
			this.Update();
		}
        
        // Configuration du controle en vue de l'étape 7 - Import
		public void setEtape7()
		{
            _nEtape = 7;
            wizardFrame7.AdxSolSrc = _solSelected;
			// Prefilled with the source folder, so the destination folder defaults to the same
			// name.
			wizardFrame7.textBox9.Text = _strFolder;
            // Ten characters is also the length the step-7 check cuts the "H" prefixed name to.
            wizardFrame7.textBox9.MaxLength = 10;

            // In every branch textBox9 is disabled and checkBox9 is unchecked. checkBox9 is
            // disabled only when the source database type is "ORACLE", _bUseDBImp is true, and the
            // two solutions are not both at dbver "10" or "11".
            if (_solSelected.ComponentDatabase.Type == "ORACLE" && _bUseDBImp)
            {
                // The versions are compared as exact strings. Source "11" with destination "10"
                // enables checkBox9, while source "11" with destination "9" leaves it disabled.
                if ((_solSelected.ComponentDatabase.dictionnaryGet("database.software.dbver") == "10"
                        || _solSelected.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11")
						&& (_solAdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.dbver") == "10"
                        || _solAdxSolSrc.ComponentDatabase.dictionnaryGet("database.software.dbver") == "11"))
				{
					wizardFrame7.textBox9.Enabled = false;
                    wizardFrame7.checkBox9.Checked = false;
                    wizardFrame7.checkBox9.Enabled = true;
				}
				else
				{
					wizardFrame7.textBox9.Enabled = false;
					wizardFrame7.checkBox9.Checked = false;
					wizardFrame7.checkBox9.Enabled = false;
				}
            }
            else
			{
				wizardFrame7.textBox9.Enabled = false;
				wizardFrame7.checkBox9.Checked = false;
				wizardFrame7.checkBox9.Enabled = true;
            }

            // The frame is shown only after its controls are set, so it appears already in its
            // final state.
            this.SuspendLayout();
            panelContainer.SuspendLayout();
            panelContainer.Controls.Clear();
            // Label du controle
            getTitres();
            // Controle composite
            wizardFrame7.Dock = DockStyle.Fill;
            wizardFrame7.Size = panelContainer.Size;
            wizardFrame7.Invalidate(true);
            panelContainer.Controls.Add(wizardFrame7);
            panelContainer.ResumeLayout(false);
            button4.Visible = true;
            this.ResumeLayout(false);
            this.Update();
        }
        
        #region Méthodes internes de mise à jour de l'interface

		protected override void getTitres()
		{
            // For example, step 6 reads "titWFoldStep6" and "msgWFoldStep6". Step 2 never calls
            // this method.
            titre.Text = _txtHelper.getText("titWFoldStep"+_nEtape);
            description.Text = _txtHelper.getText("msgWFoldStep"+_nEtape);
            button2.Text = _txtHelper.getText("btnNext");
        }
        #endregion
        #region Méthode de création de la solution pour les version V13
        /// <summary>
        /// Builds an in-memory source solution for a server reached at step 2. It connects with
        /// textBox1 to textBox4, reads the environment through the "set" command, reads the
        /// adxvolumes file for the home path, and reads ODBC and SQL Server registry values when
        /// SQLS7_SID is set. It then assembles three module documents into one solution element,
        /// loads it into a CAdxSolution and stores it in _solSelected. Any failed call shows a
        /// message and returns false, leaving _solSelected unchanged.
        /// </summary>
        protected virtual bool createSolV130()
        {
            // Built from the raw text boxes; CheckRuntime has already replaced textBox1 with the
            // host name the server reported.
            SadFsqV130 adxFsq = new SadFsqV130(this.textBox1.Text,this.textBox2.Text, this.textBox3.Text, 
                this.textBox4.Text, _cfgConfig);
            // Every later call on adxFsq depends on this connection.
            string strResult = adxFsq.connect();
            if (strResult != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
            {
                MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + strResult, _txtHelper.getText("errCantConnect"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            string strCmd, strValue, strError, strHeader;
            string[] tabStrDatas;
            ArrayList lstRegValue;
            strCmd = "set";
            // The "set" output is expected as NAME=VALUE lines; any error text counts as a failure
            // even when the response is OK.
            strResult = adxFsq.runCmd(strCmd, out strValue, out strError);
            if (strResult != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK || strError != "")
            {
                MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + strResult + "\r\n" + strError, _txtHelper.getText("errCantConnect"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
  
            // Parses the output into a table keyed by variable name. For the line " ORACLE_HOME =
            // /u01/ora ", the key is "ORACLE_HOME" and the value "/u01/ora". Blank lines and lines
            // without "=" are skipped, and for "A=B=C" only "B" is kept.
            StringReader strReaderValue = new StringReader(strValue);
            Hashtable hashVariable = new Hashtable();
            // Peek returns -1 at the end of the text, which ends the loop.
            while (strReaderValue.Peek() > 0)
            {
                 strHeader = strReaderValue.ReadLine().Trim();
                 if (strHeader != "" && strHeader.Contains("="))
                 {
                     tabStrDatas = strHeader.Split('=');
                     hashVariable.Add(tabStrDatas[0].Trim(), tabStrDatas[1].Trim());
                 }
            }

            // The path separator follows the platform the server reported: "/" for CST_UNIX and
            // "\" otherwise.
            if (adxFsq.PlateForm == BeldeLix.Console.Resources.Configuration.ConfigCST.CST_UNIX)
            {
                strCmd = adxFsq.StrAdxDir + @"/adxvolumes";
            }
            else
            {
                strCmd = adxFsq.StrAdxDir + @"\adxvolumes";
            }
            // The adxvolumes file is read as ISO-8859-1.
            strResult = adxFsq.readFile(strCmd, out strValue, BeldeLix.Console.Comm.Client.AdxServeur.ENCODING_ISO_8859_1);
            if (strResult != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
            {
                MessageBox.Show(_txtHelper.getText("errCanConnect") + "\r\n" + strResult + "\r\n" + strError, _txtHelper.getText("errCantConnect"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            // The last line starting with "A:" gives the home path; "A:/data/x3" gives "/data/x3".
            // Without such a line strHome stays empty.
            StringReader strReader = new StringReader(strValue);
			string strHome="";
            while (strReader.Peek() > 0)
            {
                 strHeader = strReader.ReadLine();
                 if (strHeader.Trim().StartsWith("A:"))
                 {
                     strHome = strHeader.Trim().Substring(2);
                 }
            }
            
			string strODBC = "";
			string strSrv_ODBC = "";
			string strInst_SqlServer = "";
			string strSqlServerHome = "";

            // Used as the module and solution name. If getShortHostName returns "srv1" and the
            // port is "1801", the name is "SRV11801".
            string xmlCompleteServerName = (Serveur.getShortHostName(this.textBox1.Text, _cfgConfig) + this.textBox2.Text).ToUpper();
			XmlDocument xmlModuleRun = new XmlDocument();
			// The runtime module is built as text and parsed only once it is complete, so every
			// element must be closed before LoadXml runs.
			string strRepXml = " <module name=\"" + xmlCompleteServerName + "\" family=\"RUNTIME\" type=\"MAIN\">";
            strRepXml += "<component.runtime.installstatus>active</component.runtime.installstatus>";
			strRepXml += "<component.runtime.name>" + xmlCompleteServerName + "</component.runtime.name>";
			strRepXml += "<component.runtime.path>" + adxFsq.StrAdxDir + "</component.runtime.path>";
            strRepXml += "<component.runtime.platform>" + adxFsq.PlateForm + "</component.runtime.platform>";
			strRepXml += "<component.runtime.servername>" + adxFsq.getHostName() + "</component.runtime.servername>";
			strRepXml += "<component.runtime.version>V130</component.runtime.version>";
			strRepXml += "<runtime.adxd.adxdlog />";
			strRepXml += "<runtime.adxd.adxdtra />";
            strRepXml += "<runtime.adxd.adxlan />";
			strRepXml += "<runtime.adxd.adxport>" + adxFsq.getPort() + "</runtime.adxd.adxport>";
			strRepXml += "<runtime.adxd.adxserialpath/>";
            strRepXml += "<runtime.adxd.adxstatus />";
			strRepXml += "<runtime.adxd.adxtra />";
			strRepXml += "<runtime.http.hostnamepublic />";
			strRepXml += "<runtime.http.portpublic />";
			strRepXml += "<runtime.login.adxservicedom />";
			strRepXml += "<runtime.login.adxservicepwd/>";
			strRepXml += "<runtime.login.adxserviceusr/>";

			// SQLS7_SID in the environment selects SQL Server; otherwise the database is treated
			// as Oracle.
			if (hashVariable.ContainsKey("SQLS7_SID"))
			{
				// DATASOURCE names the ODBC data source whose registry entry holds the server
				// name.
				strInst_SqlServer = ((string)hashVariable["DATASOURCE"]).Trim();
				strSrv_ODBC = "";
				strODBC = "";
				strSqlServerHome = "";
				strResult = _solCtrl.GetRegistryValue(adxFsq, @"SOFTWARE\ODBC\ODBC.INI\" + strInst_SqlServer, @"Server", out lstRegValue);
                if (strResult != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
				{
					MessageBox.Show(_txtHelper.getText("errCanGetODBC") + "\r\n" + strResult, _txtHelper.getText("errCanGetODBC"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
				// The ODBC "Server" value is expected in the form "server\instance". For
				// "DBHOST\INST1" this gives server "DBHOST" and instance "INST1". A value without
				// a backslash names a default instance and gives an empty instance.
				strODBC = (string)lstRegValue[0];
				string[] tabStrSplit = strODBC.Split(new char[]{'\\'});
				strSrv_ODBC = tabStrSplit[0];
				strODBC = tabStrSplit.Length > 1 ? tabStrSplit[1] : "";
				// The SQL Server client path read here becomes both runtime.odbc.dbhome and
				// database.software.dbhome.
				strResult = _solCtrl.GetRegistryValue(adxFsq, @"SOFTWARE\Microsoft\Microsoft SQL Server\80\Tools\ClientSetup", @"SQLPath", out lstRegValue);
                if (strResult != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
				{
					MessageBox.Show(_txtHelper.getText("errCanGetSQLPath") + "\r\n" + strResult, _txtHelper.getText("errCanGetSQLPath"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return false;
				}
				strSqlServerHome =  (string)lstRegValue[0];

				// The DATASOURCE value becomes the runtime dblink when it is present, and an empty
				// element otherwise.
				if (hashVariable.ContainsKey("DATASOURCE")) strRepXml += "<runtime.odbc.dblink >" +  hashVariable["DATASOURCE"] + "</runtime.odbc.dblink>";
				else  strRepXml += "<runtime.odbc.dblink />";
				strRepXml += "<runtime.odbc.dbhome>" + strSqlServerHome + "</runtime.odbc.dbhome>";
			}
			else
			{
                // When ORACLE_HOME is missing, an empty dbhome element is written.
                if (hashVariable.ContainsKey("ORACLE_HOME"))
                {
                    strRepXml += "<runtime.odbc.dbhome >" + hashVariable["ORACLE_HOME"] + "</runtime.odbc.dbhome>";
                }
                else
                {
                    strRepXml += "<runtime.odbc.dbhome />";
                }
				// The dblink source is chosen in order: TWO_TASK, then LOCAL, then ORACLE_SID.
				// When none is set, no dblink element is written at all.
				if (hashVariable.ContainsKey("TWO_TASK") )
				{
					strRepXml += "<runtime.odbc.dblink >" +  hashVariable["TWO_TASK"] + "</runtime.odbc.dblink>";
				}
				else if (hashVariable.ContainsKey("LOCAL") )
				{
					strRepXml += "<runtime.odbc.dblink >" +  hashVariable["LOCAL"] + "</runtime.odbc.dblink>";
				}
				else if (hashVariable.ContainsKey("ORACLE_SID") )
				{
					strRepXml += "<runtime.odbc.dblink >" +  hashVariable["ORACLE_SID"] + "</runtime.odbc.dblink>";
				}
				
			}
            
			strRepXml += "<runtime.odbc.forcedblink />";
			strRepXml += "</module>";
			// Parsing fails here if any inserted value breaks the markup.
			xmlModuleRun.LoadXml(strRepXml);
            


			// The application module's home folder is strHome with "X3130" appended using the
			// platform separator; the legislation is a fixed literal.
			XmlDocument xmlModuleX3 = new XmlDocument();
			strRepXml = "<module name=\"" + xmlCompleteServerName + "\" family=\"APPLICATION\" type=\"X3130\">";
			strRepXml += "<application.bo.proxypass />";
			strRepXml += "<application.bo.systeme />";
			if (adxFsq.PlateForm == BeldeLix.Console.Resources.Configuration.ConfigCST.CST_UNIX)
			{
				strRepXml += "<application.folders.flddirmain>" + strHome + "/X3130</application.folders.flddirmain>";
			}
			else
			{
				strRepXml += "<application.folders.flddirmain>" + strHome + "\\X3130</application.folders.flddirmain>";
			}
			strRepXml += "<application.folders.fldlegislation>FRA</application.folders.fldlegislation>";
			strRepXml += "<application.http.alias />";
			strRepXml += "<application.http.apachedir />";
			strRepXml += "<application.http.hostnamepublic />";
			strRepXml += "<application.http.port />";
			strRepXml += "<application.http.portpublic />";
			strRepXml += "<application.http.uncx3pubpath />";
			strRepXml += "<application.http.url />";
            strRepXml += "<component.application.installstatus>active</component.application.installstatus>";
			strRepXml += "<component.application.name>" + xmlCompleteServerName + "</component.application.name>";
			strRepXml += "<component.application.path>" + strHome + "</component.application.path>";
            strRepXml += "<component.application.platform>" + adxFsq.PlateForm + "</component.application.platform>";
			strRepXml += "<component.application.servername>" + adxFsq.getHostName() + "</component.application.servername>";
			strRepXml += "<component.application.version>V130</component.application.version>";
			strRepXml += "</module>";
			xmlModuleX3.LoadXml(strRepXml);


			// The SQL Server module fixes the platform to WIN32 and dbver to 8. It uses the full
			// name of the ODBC server part as servername and the instance part as sqlinstance. The
			// Oracle module uses dbver 9 and the runtime's own host.
			XmlDocument xmlModuleSql = new XmlDocument();
			if (hashVariable.ContainsKey("SQLS7_SID"))
			{
				strRepXml = "<module name=\"" + xmlCompleteServerName + "\" family=\"DATABASE\" type=\"SQLSERVER\">";
				strRepXml += "<component.database.installstatus>active</component.database.installstatus>";
				strRepXml += "<component.database.manualconf>True</component.database.manualconf>";
				strRepXml += "<component.database.name>" + xmlCompleteServerName + "</component.database.name>";
				strRepXml += "<component.database.path>" + adxFsq.StrAdxDirTmp + "</component.database.path>";
				strRepXml += "<component.database.platform>WIN32</component.database.platform>";
				strRepXml += "<component.database.servername>" + Serveur.getFullHostName(strSrv_ODBC, _cfgConfig) + "</component.database.servername>";
				strRepXml += "<component.database.version>V130</component.database.version>";
				strRepXml += "<database.adonix.sqlbase>" +  hashVariable["SQLS7_SID"] + "</database.adonix.sqlbase>";
				strRepXml += "<database.adonix.sqlinstance>" + strODBC + "</database.adonix.sqlinstance>";
				strRepXml += "<database.adonix.sqlodbc>" +  hashVariable["DATASOURCE"] + "</database.adonix.sqlodbc>";
				strRepXml += "<database.software.dbhome>" + strSqlServerHome + "</database.software.dbhome>";
				strRepXml += "<database.software.dbsver></database.software.dbsver>";
				strRepXml += "<database.software.dbver>8</database.software.dbver>";
				strRepXml += "<database.software.sqlinternalpwd/>";
				strRepXml += "</module>";
			}
			else
			{
				strRepXml = "<module name=\"" + xmlCompleteServerName + "\" family=\"DATABASE\" type=\"ORACLE\">";
				strRepXml += "<component.database.family>DATABASE</component.database.family>";
				strRepXml += "<component.database.installstatus>active</component.database.installstatus>";
				strRepXml += "<component.database.manualconf>True</component.database.manualconf>";
				strRepXml += "<component.database.name>" + xmlCompleteServerName + "</component.database.name>";
				strRepXml += "<component.database.path>" + adxFsq.StrAdxDirTmp + "</component.database.path>";
				strRepXml += "<component.database.platform>" + adxFsq.PlateForm + "</component.database.platform>";
				strRepXml += "<component.database.servername>" + adxFsq.getHostName() + "</component.database.servername>";
				strRepXml += "<component.database.type>ORACLE</component.database.type>";
				strRepXml += "<component.database.version>V130</component.database.version>";
				// Same order of precedence as the runtime dblink; with none of the three set, no
				// orasid element is written.
				if (hashVariable.ContainsKey("TWO_TASK") ) strRepXml += "<database.adonix.orasid >" +  hashVariable["TWO_TASK"] + "</database.adonix.orasid>";
				else if (hashVariable.ContainsKey("LOCAL") ) strRepXml += "<database.adonix.orasid >" +  hashVariable["LOCAL"] + "</database.adonix.orasid>";
				else if (hashVariable.ContainsKey("ORACLE_SID") ) strRepXml += "<database.adonix.orasid >" +  hashVariable["ORACLE_SID"] + "</database.adonix.orasid>";
				// A missing ORACLE_HOME gives null from the Hashtable, which concatenates as an
				// empty element.
				strRepXml += "<database.software.dbhome>" +  hashVariable["ORACLE_HOME"] + "</database.software.dbhome>";
				strRepXml += "<database.software.dbsver/>";
				strRepXml += "<database.software.dbver>9</database.software.dbver>";
				strRepXml += "<database.software.orainternalpwd/>";
				strRepXml += "<database.software.oraport/>";
				strRepXml += "<database.software.sqlsystempwd/>";
				strRepXml += "</module>";
			}
			xmlModuleSql.LoadXml(strRepXml);
            
			// The modules come from separate documents, so each is imported before being appended
			// in the order application, runtime, database.
			XmlDocument xmlSolution = new XmlDocument();
			xmlSolution.LoadXml("<solution name=\"" + xmlCompleteServerName + "\"/>");
			xmlSolution.DocumentElement.AppendChild(xmlSolution.ImportNode(xmlModuleX3.DocumentElement, true));
            xmlSolution.DocumentElement.AppendChild(xmlSolution.ImportNode(xmlModuleRun.DocumentElement, true));
            xmlSolution.DocumentElement.AppendChild(xmlSolution.ImportNode(xmlModuleSql.DocumentElement, true));
			BeldeLix.Console.AdxComponents.IAdxSolution adxSolDest = new BeldeLix.Console.AdxComponents.CAdxSolution(xmlCompleteServerName, _cfgConfig);
			adxSolDest.fromXml(xmlSolution);
            // Because the version is "V130", every later "V13" test on this solution takes the V13
            // branch.
            _solSelected = adxSolDest;
            
            return true;
		}
        #endregion
        #region Méthodes internes de remise a zero
        /// <summary>
        /// Clears everything step 2 produced. Clearing the saved host values makes the next step-2
        /// pass compare as changed whenever textBox1 to textBox4 hold any text, so steps 3 to 7 are
        /// reset again.
        /// </summary>
        protected virtual void raz2()
        {
            _bV130 = true;
            _solSelected = null;
            _strHostname = null;
            _strHostport = null;
            _strHostuser = null;
            _strHostpwd = null;
        }

        /// <summary>
        /// Forgets the solution picked at step 6 and marks the list path.
        /// </summary>
        protected virtual void raz6()
        {
            _bV130 = false;
            _solSelected = null;
        }
        
        /// <summary>
        /// Clearing the folder and putting frame 3 back in its waiting state makes the next
        /// setEtape3 fetch the list again, which happens while the frame's SelectedFolder is null.
        /// </summary>
        protected virtual void raz3()
        {
            _strFolder = null;
            wizardFrame3.LoadWaitFolderList();
        }
		
		/// <summary>
		/// Forgets the historical folder and clears frame 4.
		/// </summary>
		protected virtual void raz4()
		{
			_strFolderHisto = null;
			wizardFrame4.raz();
		}

		/// <summary>
		/// Returns every step-5 result to its cleared value, including _bUseDBImp, which starts as
		/// true.
		/// </summary>
		protected virtual void raz5()
		{
			_bUseDBImp = false;
			_strFolderSVG = null;
			_bOnlySchema = false;
			_strSGBDUser = null;
			_strSGBDPwd = null;
			wizardFrame5.raz();
		}

		/// <summary>
		/// Has an empty body, yet it is still called in every reset sequence.
		/// </summary>
		protected virtual void raz7()
		{
   		}
        #endregion
        #region Gestionnaires d'évenements
        /// <summary>
        /// Back button. From 2 or 6 it returns to 1; from 3 it returns to 2 or 6, depending on the
        /// selected solution's version; 4 goes to 3, 5 to 4, and 7 to 5. Leaving a step this way
        /// resets nothing beyond what the code below clears.
        /// </summary>
        protected override void Button4Click(object sender, System.EventArgs e)
        {
            // The selected solution is dropped, so step 3 cannot be reached again without choosing
            // one.
            if (_nEtape == 2 || _nEtape == 6)
            {
                _solSelected = null;
                setEtape1();
                return;               
            }
            else if (_nEtape == 3)
            {
                // A solution built at step 2 reports "V130", so it goes back to the connection
                // panel; a listed solution goes back to the list.
                if (_solSelected.ComponentApplication.Version.StartsWith("V13"))
                {
                    _solOldSelected = _solSelected;
                    setEtape2();
                    return;                   
                }
                else
                {
                    _solOldSelected = _solSelected;
                    setEtape6();
                    return;                   
                }
            }
            else if (_nEtape == 4)
            {
                setEtape3();
                return;                
            }
            else if (_nEtape == 5)
            {
                setEtape4();
                return;                
            }
            else if (_nEtape == 7)
            {
                setEtape5();
                return;                
            }
        }

        /// <summary>
        /// Next button. Each branch checks the current step's input, clears later results when a
        /// choice changed, then calls the next setter. On a failed check it shows a message, or at
        /// some steps just returns, and stays on the same step.
        /// </summary>
        protected override void Button2Click(object sender, System.EventArgs e)
        {            
            if (_nEtape == 1)
            {
                // When the path chosen on frame 1 differs from the one taken before, everything
                // gathered on the other path is reset before the step is shown.
                if (wizardFrame1.bV130)
                {
                    if (!_bV130)
                    {
                        // For example, after the list path (flag false) the user now picks V130:
                        // raz2 clears the host values, then steps 3 to 7 are cleared.
                        raz2();
                        raz3();
                        raz4();
                        raz5();
                        raz7();                        
                    }
                    setEtape2();
                    return;
                }
                else
                {
                    if (_bV130)
                    {
                        raz6();                        
                        raz3();
                        raz4();
                        raz5();
                        raz7();                        
                    }
                    setEtape6();
                    return;                    
                }
            }
            else if (_nEtape == 2 && CheckRuntime())
            {
                // CheckRuntime in the condition must succeed first; if it fails, no other branch
                // matches step 2, so nothing happens.
                if (createSolV130())
                {
                    // The server is registered in ServeurProvider before step 3 fetches the folder
                    // list; checkBox2 decides whether the password is passed.
                    BeldeLix.Console.Comm.Client.Serveur serverTmp = null;
                    if (this.checkBox2.Checked)
                    {
                        serverTmp = new AdxServeur(this.textBox1.Text, this.textBox2.Text, this.textBox3.Text, this.textBox4.Text, _cfgConfig);
                    }
                    else
                    {
                        serverTmp = new BeldeLix.Console.Comm.Client.Serveur(this.textBox1.Text, this.textBox2.Text, this.textBox3.Text, _cfgConfig);
                    }

                    ServeurProvider.setServeur(serverTmp, _cfgConfig);
                    // Any change among the four connection values makes steps 3 to 7 stale, so
                    // they are reset before the new values are stored.
                    if (this.textBox1.Text != _strHostname || this.textBox2.Text != _strHostport || this.textBox3.Text != _strHostuser
                            || this.textBox4.Text != _strHostpwd)
                    {
                        raz3();
                        raz4();
                        raz5();
                        raz7();                        
                    }
                    _strHostname = this.textBox1.Text;
                    _strHostport = this.textBox2.Text;
                    _strHostuser = this.textBox3.Text; 
                    _strHostpwd  = this.textBox4.Text;
                    // The folder is cleared on every successful step-2 pass, even when the server
                    // is unchanged.
                    _strFolder = null;
                    setEtape3();
                    return;                    
                }
                return;                
            }
            else if (_nEtape == 6)
            {
                // A solution must be selected, it must not have the destination's name, and it
                // must load; when the load fails, the dialog stays on step 6 without a message.
                if (wizardFrame2.SelectedSol != null)
                {
                    if (wizardFrame2.SelectedSol.Name != _solAdxSolSrc.Name)
                    {
                        // On a first pass _solSelected is null, and nothing is reset.
                        if (_solSelected != null && _solSelected.Name != wizardFrame2.SelectedSol.Name)
                        {
                            raz3();
                            raz4();
                            raz5();
                            raz7();                        
                        }
                        _solSelected = wizardFrame2.SelectedSol;
                        if (_solCtrl.loadSolution(_solSelected))
                        {
                            setEtape3();     
                            return;
                        }                        
                    }
                    else
                    {
                        MessageBox.Show(_txtHelper.getText("errSolChoice1"), _txtHelper.getText("titSolChoice"));
                        return;
                    }
                }
                else
                {
                    MessageBox.Show(_txtHelper.getText("errSolChoice2"), _txtHelper.getText("titSolChoice"));
                    return;
                }
            }
            else if (_nEtape == 3)
            {
                // Choosing a different folder invalidates the historical folder, the export
                // settings and the import settings.
                if (wizardFrame3.SelectedFolder != null)
                {
                    if (wizardFrame3.SelectedFolder != _strFolder)
                    {
                        raz4();
                        raz5();
                        raz7();                        
                    }
                    _strFolder = wizardFrame3.SelectedFolder;
                    setEtape4();
                    return;
                }
                else
                {
                    MessageBox.Show(_txtHelper.getText("msgFolderChoice"), _txtHelper.getText("titFoldChoice"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
            }
            else if (_nEtape == 4)
			{
				// For V13 solutions, a known administrator login typed in frame 4 has its password
				// passed through cryptPasswd and stored in the database component. Matching
				// ignores case and surrounding spaces, so " SYS " on "ORACLE" sets orainternalpwd;
				// other logins store nothing.
				if (_solSelected.ComponentApplication.Version.StartsWith("V13"))
				{
                    string strLogin = wizardFrame4.textBox1.Text;
                    string strPwd = AdxServeur.cryptPasswd(wizardFrame4.textBox2.Text);

                    if (_solSelected.ComponentDatabase.Type == "ORACLE" && strLogin.Trim().ToLower() == "system")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.sqlsystempwd", strPwd);
                    }
                    else if (_solSelected.ComponentDatabase.Type == "ORACLE" && strLogin.Trim().ToLower() == "sys")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.orainternalpwd", strPwd);
                    }
                    else if (_solSelected.ComponentDatabase.Type == "SQLSERVER" && strLogin.Trim().ToLower() == "sa")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.sqlinternalpwd", strPwd);
                    }

				}
				// A historical folder is optional. When it is requested, the name must not be
				// blank.
				if (!wizardFrame4.bGetHisto)
				{
					_strFolderHisto = null;
					setEtape5();
					return;
				}
				else if (wizardFrame4.strGetHisto.Trim() == "")
				{
					MessageBox.Show(_txtHelper.getText("msgFolderChoice"), _txtHelper.getText("titFoldChoice"), MessageBoxButtons.OK, MessageBoxIcon.Information);
					return;
				}
				else
				{
                    
					_strFolderHisto = wizardFrame4.strGetHisto;
					setEtape5();
					return;
				}
			}
			else if (_nEtape == 5)
			{
                // Same password handling as at step 4, but reading frame 5's login and password.
                if (_solSelected.ComponentApplication.Version.StartsWith("V13"))
                {
                    string strLogin = wizardFrame5.textBox1.Text;
                    string strPwd = AdxServeur.cryptPasswd(wizardFrame5.textBox2.Text);

                    if (_solSelected.ComponentDatabase.Type == "ORACLE" && strLogin.Trim().ToLower() == "system")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.sqlsystempwd", strPwd);
                    }
                    else if (_solSelected.ComponentDatabase.Type == "ORACLE" && strLogin.Trim().ToLower() == "sys")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.orainternalpwd", strPwd);
                    }
                    else if (_solSelected.ComponentDatabase.Type == "SQLSERVER" && strLogin.Trim().ToLower() == "sa")
                    {
                        _solSelected.ComponentDatabase.dictionnarySet("database.software.sqlinternalpwd", strPwd);
                    }

                }

				// With radio1, the folder name is required and must contain only A-Z, digits,
				// underscore or comma. "DEMO_1" passes, "demo" fails, and so does " DEMO", because
				// the regex sees the untrimmed text.
				if (wizardFrame5.radio1.Checked && wizardFrame5.textBox3.Text.Trim() == "")
				{
					MessageBox.Show(_txtHelper.getText("msgNeedFolder"), _txtHelper.getText("titFoldCheck"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return ;
				}
				if (wizardFrame5.radio1.Checked && Regex.IsMatch(wizardFrame5.textBox3.Text, @"[^A-Z,0-9,_]"))
				{
					MessageBox.Show(_txtHelper.getText("titIncorrectSaisie") + " : " + wizardFrame5.textBox3.Text, _txtHelper.getText("titFoldCheck"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return ;
				}
				// With radio2, a user name is required.
				if (wizardFrame5.radio2.Checked && wizardFrame5.textBox1.Text.Trim() == "")
				{
					MessageBox.Show(_txtHelper.getText("errIncorrectUser"), _txtHelper.getText("errIncorrectParam"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					return ;
				}
				// radio1 needs both CheckSVG and CheckSGBDUser to pass, then stores the frame's
				// folder and schema-only flag and turns _bUseDBImp off. radio2 needs only
				// CheckSGBDUser and sets schema-only and _bUseDBImp on.
				if (wizardFrame5.radio1.Checked)
				{
					if (wizardFrame5.CheckSVG(_solSelected, _strFolder, _strFolderHisto) && 
                        wizardFrame5.CheckSGBDUser(_solSelected, wizardFrame3.SelectedFolder, wizardFrame4.strGetHisto))
					{
						_strFolderSVG = wizardFrame5.FolderSVG;
						_bOnlySchema = wizardFrame5.SVGNoData;
						_bUseDBImp = false;
						setEtape7();                        
						return;
					}
				}
				else
				{
                    if (wizardFrame5.CheckSGBDUser(_solSelected, wizardFrame3.SelectedFolder, wizardFrame4.strGetHisto))
					{
						_strFolderSVG = null;
						_bOnlySchema = true;
						_bUseDBImp = true;
						setEtape7();                        
						return;
					}
				}
                // A failed check leaves the dialog on step 5; the check methods handle their own
                // messages, if any.
                return;                
			}
			else if (_nEtape == 7)
			{
				// Test Dossier
				if (wizardFrame7.checkBox9.Checked)
				{
					// When checkBox9 asks for a new destination folder, its ID must not be blank,
					// must not be PARAM or APL, and must be confirmed when it already exists in
					// the destination.
					string strNewFoldID = wizardFrame7.textBox9.Text.Trim();
					string strNewFoldIDHisto = "H" + strNewFoldID;
					// The "H" prefixed name is cut to ten characters; "ABCDEFGHIJ" gives
					// "HABCDEFGHI".
					strNewFoldIDHisto = (strNewFoldIDHisto.Length>10? strNewFoldIDHisto.Substring(0,10) : strNewFoldIDHisto);
					if (strNewFoldID.Trim() == "")
					{
						MessageBox.Show(_txtHelper.getText("errFolderNameRequire"), _txtHelper.getText("errIncorrectParam"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return ;
					}
					if (strNewFoldID == "PARAM" || strNewFoldID == "APL")
					{
						// Nom de dossier non autorisé
						string strMessage = strNewFoldID + " : " + _txtHelper.getText("errFolderNameValid");
						MessageBox.Show(strMessage, _txtHelper.getText("errIncorrectParam"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return ;						
					}
					XmlNode node = _xmlFoders.SelectSingleNode("/INFOFOLDERS/ACTUAL/FOLDER[@ID='" + strNewFoldID + "']");
					// No confirmation is asked when the ID equals the source folder name.
					if (node!=null && strNewFoldID != _strFolder)
					{
						if (MessageBox.Show(_txtHelper.getText("askFold"), _txtHelper.getText("msgVerifParams"), 
							MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No) return ;
					}
				}
				// The step ends with a login test on the destination's parent folder, using the
				// user name and password from frame 7.
				string strAdxLogin = wizardFrame7.textBox5.Text;
				string strAdxPwd = wizardFrame7.textBox4.Text;
				// On récupère le serveur dans le provider
				BeldeLix.Console.Comm.Client.Serveur adxServCible = ServeurProvider.getServeur(_solAdxSolSrc.ComponentApplication.ServerName, _cfgConfig);
                if (_solCtrl.chargeServeur(adxServCible, _cfgConfig))
                {
					// Pour le port, on compare avec la porte du serveur Source, pas celle enregistre dans le Serveur
					adxServCible.setPort(_solAdxSolSrc.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport"));
					AdxClient adxClient = new AdxClient(_strParentFolder, strAdxLogin, strAdxPwd, _strParentFolderLang, adxServCible, _cfgConfig);
					string strRep = adxClient.connect();
					// The connection is opened only to test the login, and it is closed before the
					// result is checked.
					adxClient.close();
					
					if (strRep != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK) 
					{
						MessageBox.Show(_txtHelper.getText("errUserOrPwdIncorrect") + "\r\n" + strRep, _txtHelper.getText("errIncorrectParam"),
							MessageBoxButtons.OK, MessageBoxIcon.Error);
						return ;
					}
					// Setting DialogResult on a modal form closes it, handing control back to the
					// caller.
					DialogResult = DialogResult.OK;
				}
				return ;
			}
        }

        #endregion
		#endregion
		#region Accesseurs
		/// <summary>
		/// Returns the source solution chosen at step 2 or 6.
		/// </summary>
		public BeldeLix.Console.AdxComponents.IAdxSolution SolAdxSrc
		{
			get {return _solSelected;}
		}

        /// <summary>
        /// Returns the solution that was passed to the constructor.
        /// </summary>
        public BeldeLix.Console.AdxComponents.IAdxSolution SolAdxDest
        {
            get { return _solAdxSolSrc; }
        }

        public string FolderSrc
		{
			get {return _strFolder;}
		}
		
		public string FolderDest
		{
			get 
            {
                // The destination folder is the typed ID when checkBox9 is checked, and the source
                // folder otherwise.
                return wizardFrame7.checkBox9.Checked ? wizardFrame7.textBox9.Text : this.FolderSrc; 
            }
		}
		
		public string FolderHistoSrc
		{
			get {return _strFolderHisto;}
		}

		public string FolderSVG
		{
			get {return _strFolderSVG;}
		}

		public bool SVGNodata
		{
			get {return _bOnlySchema;}
		}


		public bool UseDBImp
		{
			get {return _bUseDBImp;}
		}


		/// <summary>
		/// This and the properties that follow read frame 7's controls at the moment they are
		/// called, so they reflect whatever those controls hold then.
		/// </summary>
		public string StrSizDat
		{
			get 
			{ 
				return wizardFrame7.textBox1.Text;
			}
		}
		
		public string StrSizIdx
		{
			get 
			{ 
					return wizardFrame7.textBox2.Text;
			}
		}

		public string StrSqlOtherFileGrp
		{
			get 
			{ 
					// "2" when checkBox1 is checked.
					if (wizardFrame7.checkBox1.Checked) return "2";
					else return "1"; // Sans fichiers séparés
			}
		}

		public string StrAdxUser
		{
			get 
			{ 
					return wizardFrame7.textBox5.Text; 
			}
		}

		public string StrAdxPwd
		{
			get 
			{ 
				return wizardFrame7.textBox4.Text; 
			}
		}

		public string StrDosRef
		{
			get 
			{ 
				return wizardFrame7.comboBox33.Text; 
			}
		}
		

		public string StrDosCop
		{
			get 
			{ 
					return wizardFrame7.comboBox43.Text; 
			}
		}

		/// <summary>
		/// Tests the connection for step 2. Host, port and user must be filled, but the password
		/// may be empty. _bV130 picks SadFsqV130 or SadFsq.
		/// </summary>
		protected override bool CheckRuntime()
		{
            if (this.textBox1.Text != "" && this.textBox2.Text != "" && this.textBox3.Text != "")
			{
                SadFsq adxFsq = null;
                if(_bV130)
                {
                    adxFsq = new SadFsqV130(this.textBox1.Text, this.textBox2.Text, this.textBox3.Text, this.textBox4.Text, _cfgConfig);
                }
                else
                {
                    adxFsq = new SadFsq(this.textBox1.Text, this.textBox2.Text, this.textBox3.Text, this.textBox4.Text, _cfgConfig);
                }
				// The platform is stored and the connection closed before the result is tested, so
				// both happen even when connect fails.
				string result = adxFsq.connect();
                _strCurrentPlatform = adxFsq.PlateForm;
                adxFsq.close();
				if (result != BeldeLix.Console.Comm.Client.AdxServeur.CST_RESPONSE_OK)
				{
					base.afficheConnectError(result);
				}
				else 
                {
                    // On success, textBox1 is replaced by the name the server reports.
                    // createSolV130, the registered server and the host-change check in
                    // Button2Click then all use that name.
                    this.textBox1.Text = adxFsq.getHostName();
                    return true;
				}
			}
			else
			{
				// Reached when host, port or user is empty; the method then returns false.
				MessageBox.Show(_txtHelper.getText("msgLoginrequired"),_txtHelper.getText("errConnectEchec"),MessageBoxButtons.OK,MessageBoxIcon.Error);
			}
			return false;
		}

		#endregion
	}	
}
