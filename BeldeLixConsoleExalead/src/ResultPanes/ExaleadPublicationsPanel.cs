/*
 * Shows the solutions published on an Exalead server in an upper list and, for the selected
 * solution, its folders as a checklist below. It also drives adding a publication, unpublishing,
 * and updating which folders are published. launch reads the server's publication file and, for
 * each solution in it, fetches that solution's FOLDERS.xml to build a small <dossiers>
 * XmlDocument, which it stores in the row's Tag. afficheSelectedSol turns that document into
 * checklist items, and ItemCheckChanged edits it in place and paints the row with
 * ConfigCST.updateColor while any folder differs from its original state. ButtonPublish_Click
 * collects the painted rows, asks for an account per solution and passes the edited documents to
 * an ExaleadConfigurator run inside a progress dialog. Each action ends by reloading the server in
 * the scope pane and calling refresh_ButtonClick, so the lists are rebuilt from the server.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Diagnostics;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.ComponentModel;
using System.Reflection;

using log4net;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Comm;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.Forms;
using BeldeLix.Console.Traces;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Configuration;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Exalead.Configurators;
using BeldeLix.Console.Exalead.Forms;
using System.Xml;

namespace BeldeLix.Console.Exalead.ResultPanes
{
    /// <summary>
    /// <p>Classe d'interface pour la gestion des publications pour exalead</p>
    /// </summary>
    public class ExaleadPublicationsPanel : ExaleadPanelBase
    {
        #region Variables
        /// <summary>
        /// Definition de la trace de la classe
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// couleur de fond des items de la liste view
        /// </summary>
        private Color colorDefault;

        /// <summary>
        /// indicateur de modif sur la liste des dossiers de l'item
        /// </summary>
        private bool bItemCheckOk = true;
        #endregion

        #region Constructors


        /// <summary>
        /// Passes the module, the server XML and the configuration to the base class, then sets
        /// captions in the current language and fills the shared image list; the code after the
        /// base call reads _txtHelper and _cfgConfig, so they must be usable once the base
        /// constructor has run.
        /// </summary>
        public ExaleadPublicationsPanel(ModuleExalead pmodExaleadServer, XmlDocument pxmlExaleadServer, Config pConfig)
            : base(pmodExaleadServer, pxmlExaleadServer, pConfig)
        {
            #region Traces
            // The IsInfoEnabled and IsDebugEnabled tests keep the trace strings from being built
            // when log4net has those levels turned off.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                log.Debug("[pmodExaleadServer=\"" + pmodExaleadServer + "\"," +
                    "pxmlExaleadServer=\"" + pxmlExaleadServer + "\"," +
                    "pConfig=\"" + pConfig + "\"]");
            }
            #endregion

            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // lecture des ressources textes dans la langue courante
            label3.Text = _txtHelper.getText("tbcPublications");
            // The icon is converted with ToBitmap because PictureBox-style Image properties take
            // an Image, and System.Drawing.Icon is not one.
            icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadlink32.ico", _cfgConfig)).ToBitmap();
            // column1 to column4 head listView1: solution id, solution label, the ids of folders
            // published to Exalead, and the lock flag that launch fills with the localized motYes
            // or motNo.
            column1.Text = _txtHelper.getText("hdrIdSolution");
            column2.Text = _txtHelper.getText("hdrLabelSolution");
            column3.Text = _txtHelper.getText("hdrPublishFolders");
            column4.Text = _txtHelper.getText("hdrLocked");
            columnHeader1.Text = _txtHelper.getText("hdrNameLocal");
            columnHeader2.Text = _txtHelper.getText("hdrPortLocal");
            columnHeader3.Text = _txtHelper.getText("hdrNamePublic");
            columnHeader4.Text = _txtHelper.getText("hdrPortPublic");
            columnHeader5.Text = _txtHelper.getText("hdrUser");
            columnHeader6.Text = _txtHelper.getText("hdrPwd");
            columnHeader7.Text = _txtHelper.getText("hdrAttributes");
            columnHeader8.Text = _txtHelper.getText("hdrId");
            columnHeader9.Text = _txtHelper.getText("hdrValue");
            tabDossiers.Text = _txtHelper.getText("tbcPubFolders");
            label4.Text = _txtHelper.getText("lblPublishInfo");
            // The order of these Add calls fixes the indexes used elsewhere: index 0
            // (appliverrou16.ico) is given to rows of solutions that no longer exist, index 1
            // (fld16.ico) and index 2 (hfld16.ico) mark normal and archive folders in listView2,
            // and index 6 is the tab icon; inserting or reordering an icon shifts all of them.
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstfld16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "2servers16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "odbc16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16.ico", _cfgConfig));
            imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "verrou16.ico", _cfgConfig));
            // Index 6 is lstfld16.ico, the seventh icon added above.
            tabDossiers.ImageIndex = 6;
            // The folder tab and checklist stay disabled until afficheSelectedSol finds a selected
            // row that carries folder data.
            tabDossiers.Enabled = false;
            listView2.Enabled = false;
        }

        /// <summary>
        /// pour Designer
        /// </summary>
        public ExaleadPublicationsPanel()
        {
            // Parameterless constructor for the designer: it only builds the controls, so no
            // captions are set and the image list stays empty.
            InitializeComponent();
        }
        #endregion
        #region Designer generated code
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ColumnHeader columnHeader9;
        private System.Windows.Forms.ColumnHeader columnHeader8;
        private System.Windows.Forms.ColumnHeader columnHeader7;
        private System.Windows.Forms.ColumnHeader column4;
        private System.Windows.Forms.ColumnHeader column3;
        private System.Windows.Forms.ColumnHeader columnHeader6;
        private System.Windows.Forms.ColumnHeader columnHeader5;
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader column2;
        private System.Windows.Forms.ColumnHeader column1;
        private Panel panel4;
        /// <summary>
        /// Checklist of the selected solution's folders; each item's Tag is the &lt;dossier&gt;
        /// XmlNode it shows, inside the document held by the selected listView1 row.
        /// </summary>
        private ListView listView2;
        private Panel panel3;
        /// <summary>
        /// One row per solution in the publication file; its Tag holds the &lt;dossiers&gt;
        /// XmlDocument built by launch, or null for rows whose folders could not be read or whose
        /// solution is gone.
        /// </summary>
        private ListView listView1;
        private Splitter splitter1;
        private System.ComponentModel.IContainer components;
        private ImageList imageList1;
        private TabPage tabDossiers;
        private TabControl tabControl1;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.listView1 = new ListView();
            this.column1 = new ColumnHeader();
            this.column2 = new ColumnHeader();
            this.column3 = new ColumnHeader();
            this.column4 = new ColumnHeader();
            this.imageList1 = new ImageList(this.components);
            this.splitter1 = new Splitter();
            this.tabControl1 = new TabControl();
            this.tabDossiers = new TabPage();
            this.panel3 = new Panel();
            this.listView2 = new ListView();
            this.panel4 = new Panel();
            this.label4 = new Label();
            this.columnHeader1 = new ColumnHeader();
            this.columnHeader2 = new ColumnHeader();
            this.columnHeader3 = new ColumnHeader();
            this.columnHeader4 = new ColumnHeader();
            this.columnHeader5 = new ColumnHeader();
            this.columnHeader6 = new ColumnHeader();
            this.columnHeader7 = new ColumnHeader();
            this.columnHeader8 = new ColumnHeader();
            this.columnHeader9 = new ColumnHeader();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.tabDossiers.SuspendLayout();
            this.panel3.SuspendLayout();
            this.panel4.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.tabControl1);
            this.panel2.Controls.Add(this.splitter1);
            this.panel2.Controls.Add(this.listView1);
            // 
            // listView1
            // 
            this.listView1.Columns.AddRange(new ColumnHeader[] {
            this.column1,
            this.column2,
            this.column3,
            this.column4});
            this.listView1.Dock = DockStyle.Top;
            this.listView1.FullRowSelect = true;
            this.listView1.HideSelection = false;
            this.listView1.GridLines = true;
            this.listView1.Location = new System.Drawing.Point(3, 3);
            this.listView1.MultiSelect = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(574, 193);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 0;
            this.listView1.View = View.Details;
            this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
            // 
            // column1
            // 
            this.column1.Width = 158;
            // 
            // column2
            // 
            this.column2.Width = 187;
            // 
            // column3
            // 
            this.column3.Width = 168;
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // splitter1
            // 
            this.splitter1.Dock = DockStyle.Top;
            this.splitter1.Location = new System.Drawing.Point(3, 196);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(574, 3);
            this.splitter1.TabIndex = 1;
            this.splitter1.TabStop = false;
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabDossiers);
            this.tabControl1.Dock = DockStyle.Fill;
            this.tabControl1.ImageList = this.imageList1;
            this.tabControl1.Location = new System.Drawing.Point(3, 199);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(574, 230);
            this.tabControl1.TabIndex = 2;
            // 
            // tabDossiers
            // 
            this.tabDossiers.Controls.Add(this.panel3);
            this.tabDossiers.Location = new System.Drawing.Point(4, 23);
            this.tabDossiers.Name = "tabDossiers";
            this.tabDossiers.Size = new System.Drawing.Size(566, 203);
            this.tabDossiers.TabIndex = 0;
            this.tabDossiers.Text = "tabPage1";
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.listView2);
            this.panel3.Controls.Add(this.panel4);
            this.panel3.Dock = DockStyle.Fill;
            this.panel3.Location = new System.Drawing.Point(0, 0);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(566, 203);
            this.panel3.TabIndex = 0;
            // 
            // listView2
            // 
            this.listView2.CheckBoxes = true;
            this.listView2.Dock = DockStyle.Fill;
            this.listView2.FullRowSelect = true;
            this.listView2.Location = new System.Drawing.Point(0, 0);
            this.listView2.MultiSelect = false;
            this.listView2.Name = "listView2";
            this.listView2.Size = new System.Drawing.Size(566, 155);
            this.listView2.SmallImageList = this.imageList1;
            this.listView2.TabIndex = 1;
            this.listView2.View = View.List;
            this.listView2.ItemCheck += new ItemCheckEventHandler(this.ItemCheckChanged);
            // 
            // panel4
            // 
            this.panel4.Controls.Add(this.label4);
            this.panel4.Dock = DockStyle.Bottom;
            this.panel4.Location = new System.Drawing.Point(0, 155);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(566, 48);
            this.panel4.TabIndex = 0;
            //
            // label4
            //
            this.label4.Location = new System.Drawing.Point(9, 9);
            this.label4.Name = "label4";
            this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label4.Size = new System.Drawing.Size(554, 29);
            this.label4.TabIndex = 0;
            this.label4.Text = "label4";
            // 
            // columnHeader1
            // 
            this.columnHeader1.Width = 148;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Width = 131;
            // 
            // columnHeader5
            // 
            this.columnHeader5.Width = 145;
            // 
            // columnHeader6
            // 
            this.columnHeader6.Width = 174;
            // 
            // columnHeader7
            // 
            this.columnHeader7.Width = 182;
            // 
            // columnHeader8
            // 
            this.columnHeader8.Width = 95;
            // 
            // columnHeader9
            // 
            this.columnHeader9.Width = 467;
            // 
            // ExaleadPublicationsPanel
            // 
            this.Name = "ExaleadPublicationsPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.tabControl1.ResumeLayout(false);
            this.tabDossiers.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
        #region Methodes

        /// <summary>
        /// Construit la liste des actions du menu contextuel
        /// </summary>
        protected override void constructActionMenu()
        {
            #region Traces
            // Builds the context-menu entries; add, delete and publish use the same handlers as
            // the toolbar buttons built in contructActionToolBar, so both paths behave alike.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // action : Ajouter une solution e publier
            CMenuEntry mitAdd = new CMenuEntry(_txtHelper.getText("tipAddPublish"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16new.ico", _cfgConfig));
            mitAdd.Clicked += new System.EventHandler(this.ButtonAdd_Click);
            // action : Supprimer une publication
            CMenuEntry mitDel = new CMenuEntry(_txtHelper.getText("tipDelPublish"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16del.ico", _cfgConfig));
            mitDel.Clicked += new System.EventHandler(this.ButtonDel_Click);
            // action : Mise e jour de la publication
            CMenuEntry mitUpd = new CMenuEntry(_txtHelper.getText("tipApplyPublish"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16refresh.ico", _cfgConfig));
            mitUpd.Clicked += new System.EventHandler(this.ButtonPublish_Click);

            // A CMenuEntry with Separator set carries no text or handler and sits between the
            // publication actions and refresh/help.
            CMenuEntry mmiSeparator = new CMenuEntry();
            mmiSeparator.Separator = true;

            CMenuEntry mmiHelp = new CMenuEntry(_txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new System.EventHandler(this.HelpEdit));
            CMenuEntry mmiRefresh = new CMenuEntry(_txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new System.EventHandler(this.refresh_ButtonClick));

            // Stores the entries in _actionMenu in this order: the three publication actions, the
            // separator, refresh, then help.
            _actionMenu = new CMenuEntry[] { mitAdd, mitDel, mitUpd, mmiSeparator, mmiRefresh, mmiHelp };
        }

        /// <summary>
        /// Construit la liste des actions de la barre d'outils
        /// </summary>
        protected override void contructActionToolBar()
        {
            #region Traces
            // Builds the toolbar with the same icons and handlers as the menu, adding short button
            // text and tooltips taken from the text helper.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // action : Ajouter une solution e publier
            CToolBarButton actAdd = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16new.ico", _cfgConfig));
            actAdd.Clicked += new System.EventHandler(this.ButtonAdd_Click);
            actAdd.ToolTipText = _txtHelper.getText("tipAddPublish");
            actAdd.Text = _txtHelper.getText("btnAddPublish");
            // action : Supprimer une publication
            CToolBarButton actDel = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16del.ico", _cfgConfig));
            actDel.Clicked += new System.EventHandler(this.ButtonDel_Click);
            actDel.ToolTipText = _txtHelper.getText("tipDelPublish");
            actDel.Text = _txtHelper.getText("btnUnpublish");
            // action : Mise e jour de la publication
            CToolBarButton actUpd = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadpub16refresh.ico", _cfgConfig));
            actUpd.Clicked += new System.EventHandler(this.ButtonPublish_Click);
            actUpd.ToolTipText = _txtHelper.getText("tipApplyPublish");
            actUpd.Text = _txtHelper.getText("btnPublish");

            CToolBarButton sep = new CToolBarButton();
            sep.Separator = true;

            // Refresh and help receive their handler through the constructor rather than Clicked,
            // and get a tooltip but no Text.
            CToolBarButton actRefresh = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig), new System.EventHandler(this.refresh_ButtonClick));
            actRefresh.ToolTipText = _txtHelper.getText("tipRefreshScreen");
            CToolBarButton actHelp = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig), new System.EventHandler(this.HelpEdit));
            actHelp.ToolTipText = _txtHelper.getText("tipHelp");

            // Stores the buttons in _actionToolBar in the same order as the menu except that help
            // follows refresh here too.
            _actionToolBar = new CToolBarButton[] { actAdd, actDel, actUpd, sep, actRefresh, actHelp };
        }

        /// <summary>
        /// permet de parametrer le type d'ecran dans le cadre d'un ecran standard
        /// </summary>
        protected override ExaleadScreenType ScreenType
        {
            get
            {
                #region Traces
                if (log.IsInfoEnabled)
                {
                    log.Info(MethodBase.GetCurrentMethod().Name);
                }
                #endregion
                // Fixed value that identifies this panel as the PUBLICATIONS screen to the base
                // class.
                return ExaleadScreenType.PUBLICATIONS;
            }
        }


        /// <summary>
        /// Charge les informations du panel par rapport au serveur exalead du controle d'origine
        /// </summary>
        /// <returns>
        /// true : chargement ok
        /// false: chargement ko
        /// </returns>
        public override bool load()
        {
            #region Traces
            // load resets both lists and the modification flag, then checks only that the Exalead
            // component described by the server's ./module node is ACTIVE; it reads no
            // publications, which is left to launch.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // initialise
            this.listView1.Items.Clear();
            this.listView2.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.listView2.Enabled = false;
            // Cleared because the freshly emptied lists hold no edits; ItemCheckChanged sets it
            // again on the first checkbox change.
            _bHasModif = false;

            // charge le serveur dans la technipal
            XmlDocument xmlModConfig = new XmlDocument();
            // The ./module node is copied into a standalone XmlDocument so fromXml receives a
            // whole document; if the node is missing, SelectSingleNode returns null and reading
            // OuterXml throws.
            xmlModConfig.LoadXml(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module").OuterXml);
            IAdxComponent c = CAdxComponentFactory.getAdxComponentFromType("EXALEAD", true, _cfgConfig).fromXml(xmlModConfig);
            // Any status other than ACTIVE shows msgExaleadNeedConfig and makes load return false.
            if (c.Status != CAdxComponentStatus.ACTIVE)
            {
                System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgExaleadNeedConfig"), _txtHelper.getText("msgExaleadRecupPub"),
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Permet de lancer les actions nécessaires au chargement effectif des informations, et notamment des connexions de serveur
        /// </summary>
        public override void launch()
        {
            #region Traces
            // launch fills listView1 from the publication file on the Exalead server: it connects
            // to that server, reads the file under exalead.files.datapath, and for each <solution>
            // entry connects to the solution's own server to read FOLDERS.xml. A failure on the
            // Exalead server is reported and leaves the list empty, while a failure for one
            // solution only adds a red row and the loop goes on.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // lecture du fichier de publications
            Serveur serveur = ServeurProvider.getServeur(_xmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText, _cfgConfig);
            if (_exaleadCtrl.chargeServeur(serveur, _cfgConfig))
            {
                string strRC = System.String.Empty;
                // connexion au serveur
                SadFsq sadFsq = new SadFsq(serveur, _cfgConfig);
                strRC = sadFsq.connect();
                if (strRC != AdxServeur.CST_RESPONSE_OK)
                {
                    _exaleadScopePane.Console.StatusText = _txtHelper.getText("errConnectEchec");
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errConnectEchec") + "\r\n" + strRC, _txtHelper.getText("errConnectEchec"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }
                else
                {
                    // A wait alert stays up while loading; each error path closes it before
                    // showing its message box.
                    _exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgLoadExaleadPubs"));
                    string fileName = _xmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText;
                    // The separator follows the platform reported by the connection, e.g. a data
                    // path /data on UNIX gives /data + CST_UNIX_SEP + CST_PUBLISH_FILENAME.
                    if (sadFsq.PlateForm == ConfigCST.CST_UNIX)
                    {
                        fileName = fileName + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
                    }
                    else
                    {
                        fileName = fileName + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
                    }
                    // If the publication file does not exist, the list stays empty and no message
                    // is shown.
                    if (sadFsq.isFileExist(fileName) == AdxServeur.CST_RESPONSE_OK)
                    {
                        Byte[] buffer = null;
                        strRC = sadFsq.getFile(fileName, out buffer);
                        if (strRC != AdxServeur.CST_RESPONSE_OK)
                        {
                            _exaleadScopePane.Console.StatusText = _txtHelper.getText("errGetExaleadPubs");
                            _exaleadScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errGetExaleadPubs") + "\r\n" + strRC, _txtHelper.getText("titGetExaleadPubs"),
                                 System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                        }
                        else
                        {
                            // lecture du fichier de publications
                            try
                            {
                                XmlDocument xmlDoc = new XmlDocument();
                                // A null XmlResolver keeps the parser from resolving external
                                // entities or DTDs while reading the downloaded file.
                                xmlDoc.XmlResolver = null;
                                // StreamReader decodes the bytes, honouring a byte order mark and
                                // otherwise reading UTF-8.
                                System.IO.StreamReader objReader = new System.IO.StreamReader(new MemoryStream(buffer));
                                xmlDoc.LoadXml(objReader.ReadToEnd());
                                objReader.Close();
                                // teste pour chaque publication
                                XmlNodeList myNodelist = xmlDoc.SelectNodes("/solutions/solution");
                                // A file with no /solutions/solution element leaves the list empty
                                // without fetching the console's solution list.
                                if (myNodelist.Count > 0)
                                {
                                    // The console's solution list is fetched once and used to test
                                    // whether each published solution still exists.
                                    CAdxSolutionList solutions = ModuleCtrl.getSolutionListDelegate.Invoke();
                                    // pour chaque publication
                                    foreach (XmlNode xmlNode in myNodelist)
                                    {
                                        // Each <solution> node is copied into its own document for
                                        // fromXmlDef; its type attribute picks the solution class
                                        // and must be present, or the exception ends the whole
                                        // loop.
                                        XmlDocument xmlDocSol = new XmlDocument();
                                        xmlDocSol.LoadXml(xmlNode.OuterXml);
                                        IAdxSolution unasol = CAdxSolutionFactory.getAdxSolutionFromType(xmlNode.Attributes["type"].InnerText, true, _cfgConfig);
                                        unasol.fromXmlDef(xmlDocSol);
                                        // recupere le label et le nom logique de la solution
                                        string sol = String.Format("[ID : {0}]", unasol.Name);
                                        if (unasol.Label != null && unasol.Label != "")
                                            sol = unasol.Label + " " + sol;

                                        // teste si la solution existe encore
                                        int i = 0;
                                        // A published solution counts as existing only if the
                                        // console knows its name and both entries resolve to the
                                        // same full host name; a solution of the same name on
                                        // another host falls to the else branch and is shown as
                                        // locked.
                                        if (solutions.Contains(unasol.Name) && Serveur.getFullHostName(((IAdxSolution)solutions[unasol.Name]).Server, _cfgConfig) == Serveur.getFullHostName(unasol.Server, _cfgConfig))
                                        {

                                            // si elle existe encore, recupere les infos
                                            try
                                            {
                                                // recupere le serveur de la solution
                                                Serveur serveursol = ServeurProvider.getServeur(unasol.Server, _cfgConfig);
                                                // The wait alert is closed before chargeServeur and
                                                // reopened with the solution's name once its server
                                                // is loaded.
                                                _exaleadScopePane.Console.FastDialog.closeAlert();
                                                if (!_exaleadCtrl.chargeServeur(serveursol, _cfgConfig))
                                                {
                                                    _exaleadScopePane.Console.FastDialog.closeAlert();
                                                    // Throwing here, and at each later failure in this
                                                    // block, jumps to the catch below, which adds a red
                                                    // row for this solution instead of stopping the
                                                    // loop.
                                                    throw new ApplicationException();
                                                }
                                                _exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgUpdateSolution") + "(" + unasol.Name + ")");
                                                // recupere les infos des dossiers de publications
                                                SadFsq solutionSadFsq = new SadFsq(serveursol.getHostName(), serveursol.getPort(), serveursol.getUser(), serveursol.getPwd(), _cfgConfig);
                                                strRC = solutionSadFsq.connect();
                                                if (strRC != AdxServeur.CST_RESPONSE_OK)
                                                {
                                                    _exaleadScopePane.Console.FastDialog.closeAlert();
                                                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCantConnect"), _txtHelper.getText("errCantConnect"),
                                                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                                    throw new ApplicationException();
                                                }
                                                // Separator for the solution's config path: a
                                                // backslash unless this connection reports UNIX.
                                                string sep = "\\";
                                                if (solutionSadFsq.PlateForm == ConfigCST.CST_UNIX)
                                                {
                                                    sep = "/";
                                                }
                                                byte[] buffsol = null;
                                                // FOLDERS.xml is read from the solution's
                                                // ConfigPath, and the connection is closed right
                                                // after because nothing else is fetched from this
                                                // server.
                                                strRC = solutionSadFsq.getFile(unasol.ConfigPath + sep + "FOLDERS.xml", out buffsol);
                                                solutionSadFsq.close();
                                                if (strRC != AdxServeur.CST_RESPONSE_OK)
                                                {
                                                    solutionSadFsq.close();
                                                    _exaleadScopePane.Console.FastDialog.closeAlert();
                                                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errGetFolders"), _txtHelper.getText("titPubSol"),
                                                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                                    throw new ApplicationException();
                                                }
                                                // recupere les infos des dossiers
                                                StreamReader objReader2 = new System.IO.StreamReader(new MemoryStream(buffsol));
                                                string fic = objReader2.ReadToEnd();
                                                objReader2.Close();
                                                XmlDocument xmlDoc2 = new XmlDocument();
                                                xmlDoc2.XmlResolver = null;
                                                xmlDoc2.LoadXml(fic);
                                                // Only FOLDER elements under /INFOFOLDERS/ACTUAL are
                                                // used; each needs an ID attribute and VERSION,
                                                // RELEASE, PATCH, UPDATE and LANGS children,
                                                // otherwise SelectSingleNode returns null, the
                                                // InnerText access throws, and the row turns red.
                                                XmlNodeList myNodelist2 = xmlDoc2.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
                                                // ids collects the ids of folders whose PUBLIASEAR
                                                // is YES for the third column; strFolders
                                                // accumulates one <dossier> element per folder
                                                // inside a <dossiers> root.
                                                string ids = "";
                                                string strFolders = "<dossiers>";
                                                if (myNodelist2.Count > 0)
                                                {
                                                    // en tire les informations pour les dossiers nécessaires
                                                    foreach (XmlNode xmlNode2 in myNodelist2)
                                                    {
                                                        // recupere les infos du dossier
                                                        string id = xmlNode2.Attributes["ID"].InnerText;
                                                        string origine = "";
                                                        string version = xmlNode2.SelectSingleNode("./VERSION").InnerText;
                                                        string release = xmlNode2.SelectSingleNode("./RELEASE").InnerText;
                                                        string patch = xmlNode2.SelectSingleNode("./PATCH").InnerText;
                                                        string update = xmlNode2.SelectSingleNode("./UPDATE").InnerText;
                                                        string langues = xmlNode2.SelectSingleNode("./LANGS").InnerText;
                                                        // Without a PUBLIASEAR element a folder counts as
                                                        // not published (NO); racine stays NO unless the
                                                        // folder is found to be a root.
                                                        string motherList = "NO";
                                                        string racine = "NO";
                                                        XmlNode myMother = xmlNode2.SelectSingleNode("./PUBLIASEAR");
                                                        if (myMother != null)
                                                        {
                                                            motherList = xmlNode2.SelectSingleNode("./PUBLIASEAR").InnerText;
                                                        }
                                                        // Each folder falls into one case: a HIST attribute
                                                        // marks an archive folder whose ORIGINE text goes to
                                                        // archiveof; otherwise a MOTH1 attribute marks a
                                                        // folder with a mother; with neither it is a root
                                                        // folder and racine becomes YES. Each case writes
                                                        // one trace line with the folder's version details.
                                                        if (xmlNode2.Attributes["HIST"] != null)
                                                        {
                                                            // c'est un dossier d'archives
                                                            XmlNode myOrigine = xmlNode2.SelectSingleNode("./ORIGINE");
                                                            if (myOrigine != null)
                                                            {
                                                                origine = xmlNode2.SelectSingleNode("./ORIGINE").InnerText;
                                                            }
                                                            _cfgConfig.MODULETRACE.info("[folder=\"" + id + "\",mother=\"\",origin=\"" + origine +
                                                                "\",version=\"" + version + "\",release=\"" + release + "\",patch=\"" + patch + "\",update=\"" + update +
                                                                "\",langs=\"" + langues + "\"]");
                                                        }
                                                        else if (xmlNode2.Attributes["MOTH1"] != null)
                                                        {
                                                            // c'est un dossier de mres
                                                            _cfgConfig.MODULETRACE.info("[folder=\"" + id + "\",mother=\"" + xmlNode2.Attributes["MOTH1"].InnerText + "\",origin=\"\",version=\""
                                                                    + version + "\",release=\"" + release + "\",patch=\"" + patch
                                                                    + "\",update=\"" + update + "\",langs=\"" + langues + "\"]");
                                                        }
                                                        else
                                                        {
                                                            // c'est un dossier racine
                                                            racine = "YES";
                                                            _cfgConfig.MODULETRACE.info("[folder=\"" + id + "\",mother=\"\",origin=\"\",version=\"" + version
                                                                    + "\",release=\"" + release + "\",patch=\"" + patch + "\",update=\"" + update
                                                                    + "\",langs=\"" + langues + "\"]");
                                                        }
                                                        // publiasear and publiasearorig start with the same
                                                        // value; ItemCheckChanged changes only publiasear,
                                                        // and any difference between the two is what marks a
                                                        // folder, and its solution row, as edited.
                                                        string dossier = "<dossier id=\"" + id + "\" racine=\"" + racine + "\" archiveof=\"" + origine + "\" langs=\"" + langues
                                                             + "\" publiasear=\"" + motherList + "\" publiasearorig=\"" + motherList + "\" />";
                                                        // Only folders already published to Exalead (YES)
                                                        // are listed in ids.
                                                        if (motherList == "YES")
                                                        {
                                                            // stocke les informations de langues
                                                            ids = ids + ";" + id;
                                                        }
                                                        strFolders += dossier;
                                                    }
                                                }
                                                // Every id was prefixed with ';', so for published
                                                // folders A and C ids is ';A;C' and becomes 'A;C';
                                                // with no published folder it stays empty.
                                                if (ids.Length > 0)
                                                {
                                                    // retire le premier ;
                                                    ids = ids.Substring(1);
                                                }
                                                strFolders += "</dossiers>";
                                                // constitue le doc xml associé
                                                XmlDocument xmlDoc3 = new XmlDocument();
                                                // This document becomes the row's Tag and is the
                                                // only copy of the folder states that later checkbox
                                                // edits change.
                                                xmlDoc3.LoadXml(strFolders);
                                                // ajoute l'icone de la solution e la liste des icones
                                                int yy = listView1.SmallImageList.Images.Add((Image)ModuleCtrl.getProductIcon(unasol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
                                                // cree un item
                                                ListViewItem item = new ListViewItem(new string[] {
                                                        unasol.Name,
                                                        ((IAdxSolution)solutions[unasol.Name]).Label,
                                                        ids,
                                                        _txtHelper.getText("motNo")
                                                    }, yy);
                                                // In this branch the label comes from the console's
                                                // solution list rather than the publication file,
                                                // and the lock column reads motNo.
                                                item.Tag = xmlDoc3;
                                                // ajoute l'item a la liste
                                                listView1.Items.Add(item);
                                            }
                                            catch (Exception)
                                            {
                                                // probleme : on cree une ligne bloquee
                                                int yy = listView1.SmallImageList.Images.Add((Image)ModuleCtrl.getProductIcon(unasol.Type, true, _cfgConfig).ToBitmap(), Color.Transparent);
                                                // Error rows keep the lock column at motNo but get
                                                // no Tag, so selecting one shows no folders and
                                                // ButtonDel_Click finds no active folder in it.
                                                ListViewItem itemerr = new ListViewItem(new string[] {
                                                        unasol.Name,
                                                        ((IAdxSolution)solutions[unasol.Name]).Label,
                                                        "",
                                                        _txtHelper.getText("motNo")
                                                    }, yy);
                                                itemerr.Tag = null;
                                                // Red background with white text marks a solution
                                                // whose folders could not be read;
                                                // ButtonPublish_Click only picks rows whose color
                                                // equals ConfigCST.updateColor.
                                                itemerr.BackColor = Color.Red;
                                                itemerr.ForeColor = Color.White;
                                                // ajoute l'item a la liste
                                                listView1.Items.Add(itemerr);
                                            }
                                        }
                                        else
                                        {
                                            // si elle n'existe plus, cree une ligne bloquee
                                            ListViewItem itemerr = new ListViewItem(new string[] {
                                                unasol.Name,
                                                unasol.Label,
                                                "",
                                                _txtHelper.getText("motYes")
                                            }, i);
                                            // A missing or moved solution shows the label from the
                                            // publication file, motYes in the lock column and a
                                            // null Tag; ButtonDel_Click refuses rows whose lock
                                            // column is not motNo.
                                            itemerr.Tag = null;
                                            // ajoute l'item a la liste
                                            listView1.Items.Add(itemerr);
                                        }
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                // An exception while parsing the publication file, or one raised
                                // while building an error row, ends the loop; rows already added
                                // stay in the list.
                                _exaleadScopePane.Console.FastDialog.closeAlert();
                                _exaleadScopePane.Console.StatusText = _txtHelper.getText("errLoadExaleadPubs");
                                System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errLoadExaleadPubs") + "\r\n" + e.Message, _txtHelper.getText("titGetExaleadPubs"),
                                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            }
                        }
                    }
                    // Closes the Exalead server connection and the wait alert on every path
                    // through the connected branch, including after a download error.
                    sadFsq.close();
                    _exaleadScopePane.Console.FastDialog.closeAlert();
                }
            }
            // colorDefault is taken from the first row after loading; ItemCheckChanged paints rows
            // back to it once no folder differs from its original state.
            if (listView1.Items.Count > 0)
            {
                colorDefault = listView1.Items[0].BackColor;
            }
        }

        /// <summary>
        /// Affiche les informations de la solution en cours
        /// </summary>
        /// <param name="pItemSelected">L'item selectionne</param>
        private void afficheSelectedSol(ListViewItem pItemSelected)
        {
            // initialise
            bItemCheckOk = false;
            // Rebuilds listView2 from the row's <dossiers> document while bItemCheckOk is false,
            // so check states set during the rebuild are not taken as user edits; on the early
            // return below the flag stays false until the caller sets it again.
            this.listView2.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.listView2.Enabled = false;

            // accroche le xml associe
            XmlDocument xmlSol = (XmlDocument)pItemSelected.Tag;
            // Rows without folder data, that is error rows and missing-solution rows, leave the
            // tab disabled and the list empty.
            if (xmlSol == null)
            {
                // ligne bloquee
                return;
            }
            // Rows whose image index is 0 keep the checklist disabled; rows built from FOLDERS.xml
            // carry a product icon index instead.
            if (pItemSelected.ImageIndex != 0)
            {
                tabDossiers.Enabled = true;
                listView2.Enabled = true;
            }
            // teste pour chaque dossier
            XmlNodeList myNodelist = xmlSol.SelectNodes("/dossiers/dossier");
            // BeginUpdate and EndUpdate hold off redrawing while items are built into addFolders
            // and added in one AddRange call.
            listView2.BeginUpdate();
            ArrayList addFolders = new ArrayList();
            foreach (XmlNode xmlNode2 in myNodelist)
            {
                // Image index 1 (fld16.ico) for normal folders, 2 (hfld16.ico) for archive
                // folders.
                int ii = 1;
                string id = xmlNode2.Attributes["id"].InnerText;
                // A trailing * marks a folder whose publication state was changed in this session,
                // and an archive also shows its origin, e.g. an edited folder H1 archived from
                // ROOT is shown as 'H1* (ROOT)'.
                if (xmlNode2.Attributes["publiasear"].InnerText != xmlNode2.Attributes["publiasearorig"].InnerText)
                {
                    id = id + "*";
                }
                if (xmlNode2.Attributes["archiveof"].InnerText != "")
                {
                    ii = 2;
                    id = id + " (" + xmlNode2.Attributes["archiveof"].InnerText + ")";
                }
                // cree un item
                ListViewItem item2 = new ListViewItem(id, ii);
                // The Tag is the node inside the row's document, so ItemCheckChanged writes
                // straight into that document.
                item2.Tag = xmlNode2;
                // The checkbox follows the current publiasear, not the original, so unsaved edits
                // survive switching to another solution and back.
                if (xmlNode2.Attributes["publiasear"].InnerText == "YES")
                {
                    item2.Checked = true;
                }
                // ajoute l'item a la liste
                addFolders.Add(item2);
            }
            listView2.Items.AddRange((ListViewItem[])addFolders.ToArray(typeof(System.Windows.Forms.ListViewItem)));
            listView2.EndUpdate();
            // Checkbox events count as user edits again only once every item is in place.
            bItemCheckOk = true;
        }

        /// <summary>
        /// Methode d'evenement : changement de l'item selectionne
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        private void ListView1SelectedIndexChanged(object sender, EventArgs e)
        {
            // Initialisation liee aux listview2            
            bItemCheckOk = false;
            // The folder view is cleared and disabled first, so a deselection, which leaves
            // SelectedItems empty, shows nothing; bItemCheckOk stays false until the rebuild is
            // done.
            this.listView2.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.listView2.Enabled = false;

            // Affiche les informations pour le dossier selectionne
            if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
            {
                afficheSelectedSol(listView1.SelectedItems[0]);
            }
            bItemCheckOk = true;
        }

        /// <summary>
        /// Teste une solution pour la publication
        /// </summary>
        /// <param name="pAdxSol">la solution L'item selectionne</param>
        public bool verifSolution(IAdxSolution pAdxSol)
        {
            // Returns true only when the solution's server can be loaded and reached, its
            // solution.xml can be read, and that file holds no module of family EXALEAD; each
            // failure closes the wait alert, shows a message where it has one, and returns false.
            try
            {
                // accroche le serveur
                Serveur serveur = ServeurProvider.getServeur(pAdxSol.Server, _cfgConfig);
                _exaleadScopePane.Console.FastDialog.closeAlert();
                // A false result from chargeServeur returns false with no message from this
                // method.
                if (!_exaleadCtrl.chargeServeur(serveur, _cfgConfig))
                {
                    _exaleadScopePane.Console.FastDialog.closeAlert();
                    return false;
                }
                _exaleadScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, _txtHelper.getText("msgUpdateSolution") + "(" + pAdxSol.Name + ")");
                // connexion au serveur
                SadFsq solutionSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(), _cfgConfig);
                string strRC = solutionSadFsq.connect();
                if (strRC != AdxServeur.CST_RESPONSE_OK)
                {
                    _exaleadScopePane.Console.FastDialog.closeAlert();
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCantConnect"), _txtHelper.getText("errCantConnect"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return false;
                }
                string sep = "\\";
                if (solutionSadFsq.PlateForm == ConfigCST.CST_UNIX)
                {
                    sep = "/";
                }
                byte[] buffsol = null;
                // solution.xml is read from the solution's ConfigPath, joined with a backslash or,
                // on UNIX, a slash.
                strRC = solutionSadFsq.getFile(pAdxSol.ConfigPath + sep + "solution.xml", out buffsol);
                if (strRC != AdxServeur.CST_RESPONSE_OK)
                {
                    solutionSadFsq.close();
                    _exaleadScopePane.Console.FastDialog.closeAlert();
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCanGetSolution") + "\r\n" + strRC, _txtHelper.getText("titPubSol"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return false;
                }
                StreamReader objSolFile = new System.IO.StreamReader(new MemoryStream(buffsol));
                string strSolData = objSolFile.ReadToEnd();
                objSolFile.Close();
                XmlDocument xmlSolData = new XmlDocument();
                xmlSolData.XmlResolver = null;
                xmlSolData.LoadXml(strSolData);
                CAdxSolution solution = new CAdxSolution(_cfgConfig);
                solution.fromXml(xmlSolData);
                // verifie si l'exalead n'est pas deja dans la solution
                if (xmlSolData.SelectSingleNode("/solution/module[@family='EXALEAD']") != null)
			    {
                    ((AdxServeur)solutionSadFsq).close();
                    _exaleadScopePane.Console.FastDialog.closeAlert();
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errSolDejaExaleadPub"), _txtHelper.getText("titPubSol"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return false;
                }
                ((AdxServeur)solutionSadFsq).close();
            }
            catch (Exception ex)
            {
                // Any exception, such as malformed solution.xml, is shown with its message and
                // yields false.
                _exaleadScopePane.Console.FastDialog.closeAlert();
                System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errUnknow") + "\r\n" + ex.Message, _txtHelper.getText("titPubSol"),
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                return false;
            }
            _exaleadScopePane.Console.FastDialog.closeAlert();
            return true;
        }

        #endregion
        #region Evenements

        /// <summary>
        /// Methode d'evenement : Action ajout d'une Solution
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        protected virtual void ButtonAdd_Click(object sender, System.EventArgs e)
        {
            #region Traces
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // choix de la solution e publier
            FrmLstSol emplsol = new FrmLstSol(ModuleCtrl.getSolutionListDelegate.Invoke(), _cfgConfig);
            if (emplsol.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                IAdxSolution selectedSol = emplsol.SelectedSol;
                // verifie si elle est deja publiee
                ListViewItem itemExists = null;
                // A solution already in listView1, matched by the name in the first column, is
                // rejected with a warning; this includes locked and red rows.
                foreach (ListViewItem item in listView1.Items)
                {
                    if (item.SubItems[0].Text == selectedSol.Name)
                    {
                        itemExists = item;
                        System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgAlreadyPublishedSol"), _txtHelper.getText("titPublication"),
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                        break;
                    }
                }
                // on continue si la solution n'existe pas encore
                if (itemExists == null)
                {
                    // Verifie que la solution peut etre ajoutee
                    if (verifSolution(selectedSol))
                    {
                        // serveur FIC
                        XmlDocument xmlModConfig = new XmlDocument();
                        // The configurator runs the 'publish' operation for the chosen solution
                        // with the Exalead ./module configuration, inside a modal progress dialog.
                        xmlModConfig.LoadXml(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module").OuterXml);
                        ExaleadConfigurator exaleadConfig = new ExaleadConfigurator(xmlModConfig, "publish", selectedSol, null, _exaleadCtrl, _cfgConfig);
                        AdxFrmProgress frm = new AdxFrmProgress(exaleadConfig, _cfgConfig);
                        frm.StrTitre = _txtHelper.getText("tipPublish");
                        frm.ShowDialog();
                        // After the dialog closes, whatever its outcome, the server is reloaded in
                        // the scope pane and the panel refreshed so the list matches the server.
                        _exaleadScopePane.loadExaleadServer(_xmlExaleadServer);
                        refresh_ButtonClick(null, null);
                    }
                }
            }
        }

        /// <summary>
        /// Methode d'evenement : Action de publier
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        protected virtual void ButtonPublish_Click(object sender, EventArgs e)
        {
            #region Traces
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // Collects each row whose background equals ConfigCST.updateColor, that is each
            // solution with at least one edited folder, asks for an account on each solution's
            // runtime, then runs a single 'folder_publish' operation for all of them. Any
            // exception, including a cancelled account dialog, leaves through the empty catch
            // below, so no configurator runs for any solution.
            try
            {
                
                SortedList solUpdated = new SortedList();
                SortedList locksUpdated = new SortedList();
                // recherche les items qui ont ete modifies
                foreach (ListViewItem item in listView1.Items)
                {
                    // The solution list is fetched again for every row, whether or not the row is
                    // marked as edited.
                    CAdxSolutionList solutions = ModuleCtrl.getSolutionListDelegate.Invoke();
                    if (item.BackColor == ConfigCST.updateColor)
                    {
                        // recupere la solution
                        IAdxSolution solution = (IAdxSolution)solutions[item.SubItems[0].Text];
                        // recupere le xml contenant les infos
                        XmlDocument xmlSol = (XmlDocument)item.Tag;
                        // ajoute la solution aux publiees a mettre a jour
                        solUpdated.Add(solution, xmlSol);
                        // *** recupere les infos pour la publication ***
                        // ... le dossier Id                     
                        string Id = xmlSol.SelectSingleNode(@"//dossier[@racine=""YES""]").Attributes["id"].InnerText;
                        string langues = xmlSol.SelectSingleNode(@"//dossier[@racine=""YES""]").Attributes["langs"].InnerText;
                        // ... la premiere langue                                              
                        langues = langues.Split(';')[0];
                        // recupere les infos de connexion au serveur
                        Serveur serveur = ServeurProvider.getServeur(solution.Server, _cfgConfig);
                        // connexion au serveur
                        SadFsq solutionSadFsq = new SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(), _cfgConfig);
                        string strRC = solutionSadFsq.connect();
                        if (strRC != AdxServeur.CST_RESPONSE_OK)
                        {
                            _exaleadScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCantConnect"), _txtHelper.getText("errCantConnect"),
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            throw new ApplicationException();
                        }
                        byte[] buffsol = null;
                        // The separator comes from ConfigPath itself: a path starting with '/'
                        // gets '/', any other gets a backslash, e.g. /opt/sol gives
                        // /opt/sol/solution.xml.
                        strRC = solutionSadFsq.getFile(solution.ConfigPath + (solution.ConfigPath.StartsWith("/") == true ? "/" : "\\") + "solution.xml", out buffsol);
                        if (strRC != AdxServeur.CST_RESPONSE_OK)
                        {
                            _exaleadScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCanGetSolution"), _txtHelper.getText("errCantConnect"),
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            throw new ApplicationException();
                        }
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.XmlResolver = null;
                        try
                        {
                            // A parse failure is reported as errCanGetSolution and ends the
                            // publish like the connection errors.
                            xmlDoc.Load(new MemoryStream(buffsol));
                        }
                        catch (Exception)
                        {
                            _exaleadScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCanGetSolution"), _txtHelper.getText("errCantConnect"),
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            throw new ApplicationException();
                        }
                        CAdxSolution solTmp = new CAdxSolution(_cfgConfig);
                        solTmp.fromXml(xmlDoc);
                        // The runtime main component's runtime.adxd.adxport value is the port for
                        // the second connection and is also stored in locksUpdated.
                        string newport = solTmp.ComponentRuntimeMain.dictionnaryGet("runtime.adxd.adxport");
                        // deconnexion du serveur
                        solutionSadFsq.close();
                        // modifie le port en fonction des infos de solutions lues
                        solutionSadFsq.setPort(newport);
                        // connexion au serveur
                        strRC = solutionSadFsq.connect();
                        // After close, setPort and connect, the same object talks to the
                        // solution's runtime port instead of the port from its server definition.
                        if (strRC != AdxServeur.CST_RESPONSE_OK)
                        {
                            _exaleadScopePane.Console.FastDialog.closeAlert();
                            System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errCantConnect"), _txtHelper.getText("errCantConnect"),
                                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            throw new ApplicationException();
                        }
                        // The account form gets the connected object, the root folder id and the
                        // first language; the connection is closed before the form is shown.
                        X3AccountForm frmAccX3 = new X3AccountForm(solutionSadFsq, Id, langues, _cfgConfig);
                        solutionSadFsq.close();
                        // Cancelling the account form throws and so abandons the publish for every
                        // solution, not just this one.
                        if (frmAccX3.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                        {
                            throw new ApplicationException();
                        }
                        // ajoute les infos dans le sorlist
                        System.Collections.ArrayList lstInfo = new System.Collections.ArrayList();
                        // The list holds, by position: 0 folder id, 1 user, 2 password, 3
                        // language, 4 runtime port; any reader of locksUpdated depends on this
                        // order.
                        lstInfo.Add(Id);
                        lstInfo.Add(frmAccX3.UserX3);
                        lstInfo.Add(frmAccX3.PassX3);
                        lstInfo.Add(langues);
                        lstInfo.Add(newport);
                        locksUpdated.Add(solution, lstInfo);
                    }
                }
                // aucune solution a mettre e jour
                if (solUpdated.Count == 0)
                {
                    // With no painted row a warning is shown and _bHasModif is cleared.
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgNoSolUpdated"), _txtHelper.getText("tipApplyPublish"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    _bHasModif = false;
                }
                else
                {
                    // Declining the confirmation keeps the edits and the painted rows for a later
                    // attempt.
                    if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgAskConfirmApplyPublish"), _txtHelper.getText("tipApplyPublish"),
                            System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                    {
                        // serveur FIC
                        XmlDocument xmlModConfig = new XmlDocument();
                        xmlModConfig.LoadXml(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module").OuterXml);
                        // Both lists go to a single configurator run as the 'folder_publish'
                        // operation.
                        ExaleadConfigurator exaleadConfig = new ExaleadConfigurator(xmlModConfig, "folder_publish", solUpdated,
                            locksUpdated, _exaleadCtrl, _cfgConfig);
                        AdxFrmProgress frm = new AdxFrmProgress(exaleadConfig, _cfgConfig);
                        frm.StrTitre = _txtHelper.getText("tipPublish");
                        frm.ShowDialog();
                        _exaleadScopePane.loadExaleadServer(_xmlExaleadServer);
                        // The refresh rebuilds all rows from the server, which drops the * marks
                        // and the update color.
                        refresh_ButtonClick(null, null);
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Methode d'evenement : Action de depublier
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        protected virtual void ButtonDel_Click(object sender, System.EventArgs e)
        {
            #region Traces
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // Unpublishing needs a selected row whose lock column reads motNo and none of whose
            // folders is published; otherwise a warning names the condition that failed.
            if (listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
            {
                // teste sur le verrou
                if (listView1.SelectedItems[0].SubItems[3].Text == _txtHelper.getText("motNo"))
                {
                    // recupere la solution sur laquelle on trvaille
                    CAdxSolutionList solutions = ModuleCtrl.getSolutionListDelegate.Invoke();
                    IAdxSolution solution = (IAdxSolution)solutions[listView1.SelectedItems[0].SubItems[0].Text];
                    // teste s'il y a des dossiers encore actifs
                    XmlDocument xmlSol = (XmlDocument)listView1.SelectedItems[0].Tag;
                    // A null Tag is replaced by an empty node list from a blank document, so rows
                    // without folder data count as having no active folder.
                    XmlNodeList myNodelist = (xmlSol != null) ? xmlSol.SelectNodes("/dossiers/dossier") : new XmlDocument().SelectNodes("/dossiers/dossier");
                    bool actifFolder = false;
                    // The current publiasear values are tested, so a folder unchecked in the list
                    // but not yet published already counts as inactive here.
                    foreach (XmlNode xmlNode2 in myNodelist)
                    {
                        if (xmlNode2.Attributes["publiasear"].InnerText == "YES")
                        {
                            actifFolder = true;
                        }
                    }
                    // medite en fonction
                    if (actifFolder == false)
                    {
                        // The question is msgUnpubAsk followed by the localized yes and no words
                        // and ' ?'.
                        if (System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgUnpubAsk") + _txtHelper.getText("motYes") + " / " + _txtHelper.getText("motNo") + " ?",
                            _txtHelper.getText("titUnpubSol"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                        {
                            // serveur FIC
                            XmlDocument xmlModConfig = new XmlDocument();
                            xmlModConfig.LoadXml(_xmlExaleadServer.DocumentElement.SelectSingleNode("./module").OuterXml);
                            // 'unpublish' runs for this one solution, followed by the same reload
                            // and refresh as the other actions.
                            ExaleadConfigurator exaleadConfig = new ExaleadConfigurator(xmlModConfig, "unpublish", solution, null, _exaleadCtrl, _cfgConfig);
                            AdxFrmProgress frm = new AdxFrmProgress(exaleadConfig, _cfgConfig);
                            frm.StrTitre = _txtHelper.getText("tipPublish");
                            frm.ShowDialog();
                            _exaleadScopePane.loadExaleadServer(_xmlExaleadServer);
                            refresh_ButtonClick(null, null);
                        }
                    }
                    else
                    {
                        System.Windows.Forms.MessageBox.Show(_txtHelper.getText("errExaStillPubs"), _txtHelper.getText("titUnpubSol"),
                            System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgLockedSol"), _txtHelper.getText("titUnpubSol"),
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(_txtHelper.getText("msgNoSolSelected"), _txtHelper.getText("titUnpubSol"),
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Methode d'evenement : Action d'ajout d'un dossier de publication
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        protected virtual void ItemCheckChanged(Object sender, ItemCheckEventArgs e)
        {
            // Events raised while listView2 is rebuilt are ignored. ItemCheck fires before the
            // checkbox changes, so e.NewValue is the state being set and is what gets written to
            // the folder's publiasear.
            if (bItemCheckOk)
            {
                ListViewItem item = this.listView2.Items[e.Index];
                // The Tag is the <dossier> node from the selected row's document, so the change is
                // stored in that row's Tag.
                XmlNode xmlNode2 = (XmlNode)item.Tag;
                _bHasModif = true;

                if (e.NewValue == CheckState.Checked)
                {
                    // selectionne la publication
                    xmlNode2.Attributes["publiasear"].InnerText = "YES";
                }
                else
                {
                    // deselectionne la publication
                    xmlNode2.Attributes["publiasear"].InnerText = "NO";
                }
                // change le libelle en fonction de l'etat de la publication
                string id = xmlNode2.Attributes["id"].InnerText;
                // The label is rebuilt as in afficheSelectedSol, adding or dropping the * mark:
                // unchecking a folder A that was YES gives 'A*', checking it again gives 'A'.
                if (xmlNode2.Attributes["publiasear"].InnerText != xmlNode2.Attributes["publiasearorig"].InnerText)
                {
                    id = id + "*";
                }
                if (xmlNode2.Attributes["archiveof"].InnerText != "")
                {
                    id = id + " (" + xmlNode2.Attributes["archiveof"].InnerText + ")";
                }
                item.Text = id;
                // change la couleur de fond des items
                XmlDocument xmlSol = (XmlDocument)listView1.SelectedItems[0].Tag;
                bool modif = false;
                // teste pour chaque dossier
                XmlNodeList myNodelist = xmlSol.SelectNodes("/dossiers/dossier");
                foreach (XmlNode xmlNode3 in myNodelist)
                {
                    id = xmlNode3.Attributes["id"].InnerText;
                    if (xmlNode3.Attributes["publiasear"].InnerText != xmlNode3.Attributes["publiasearorig"].InnerText)
                    {
                        modif = true;
                        break;
                    }
                }
                if (modif)
                {
                    // modifie
                    listView1.SelectedItems[0].BackColor = ConfigCST.updateColor;
                }
                else
                {
                    listView1.SelectedItems[0].BackColor = colorDefault;
                }
            }
        }

        /// <summary>
        /// Methode d'evenement : helpEdit
        /// </summary>
        /// <param name="sender">L'emetteur de l'evenement</param>
        /// <param name="e">Les parametres de   l'evenement</param>
        public void HelpEdit(Object sender, System.EventArgs e)
        {
            #region Traces
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            #endregion
            // Opens the Exalead server topic of the installation help file; if getResource returns
            // null, no help is shown.
            HelpObject h = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
            if (h != null)
            {
                h.ShowHelpTopic(new Button(), "CONSOLE/SRVEXALEAD.htm");
            }
        }
        #endregion
    }
}
