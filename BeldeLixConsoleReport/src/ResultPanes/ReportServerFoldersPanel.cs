/*
 * Shows the solutions published on a report server and lets the user add, remove or republish
 * them, along with each one's folders, runtime logins and ODBC driver. launch reads the
 * publication list from the server, or from a getadxsols reply cached in the shared report-server
 * XmlDocument, and builds one top-list row per publication whose Tag holds a solution XML element.
 * Selecting a row makes afficheSelectedSol fill the three detail tabs from that element. Edits in
 * the tabs write straight into the tagged nodes and set the base modified flag. The add, remove
 * and publish handlers copy the tagged nodes into a setadxsols request, keep only ticked folders,
 * run it through a progress dialog, drop the cached reply and reload.
 */
namespace BeldeLix.Console.Report.ResultPanes
{
    using log4net;
    using BeldeLix.Console.AdxComponents;
    using BeldeLix.Console.Comm;
    using BeldeLix.Console.Comm.Client;
    using BeldeLix.Console.CommonControls;
    using BeldeLix.Console.Modules;
    using BeldeLix.Console.ModulesCommons;
    using BeldeLix.Console.ModulesCommons.Forms;
    using BeldeLix.Console.Report.Configurators;
    using BeldeLix.Console.Resources;
    using BeldeLix.Console.Resources.Configuration;
    using BeldeLix.Console.Resources.Help;
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Reflection;
    using System.Windows.Forms;
    using System.Xml;

    /// <summary>
    /// Uses fields it does not declare (_txtHelper, _cfgConfig, _xmlReportServer, _reportCtrl,
    /// _reportScopePane, _bHasModif, _traceHelper, panel1, panel2, label3, icoSol), so they come
    /// from ReportPanelBase. The same holds for refresh_ButtonClick and for the _actionMenu and
    /// _actionToolBar arrays this class fills.
    /// </summary>
    public class ReportServerFoldersPanel : ReportPanelBase
    {
        /// <summary>
        /// Gate for ItemCheckChanged. It is set to false while code fills the folder list, so ticks
        /// made by the code change neither a node's coche attribute nor the modified flag.
        /// </summary>
        private bool bItemCheckOk = true;
        /// <summary>
        /// Columns of listView1: publication id, solution label, the published folder ids joined by
        /// spaces, and the locked marker (motYes or motNo). ButtonDel_Click tests the locked marker
        /// through SubItems[3].
        /// </summary>
        private ColumnHeader column1;
        private ColumnHeader column2;
        private ColumnHeader column3;
        private ColumnHeader column4;
        /// <summary>
        /// columnHeader1 to columnHeader6 are listView3's columns and columnHeader7 to
        /// columnHeader9 are listView4's. Their texts are set by resource key in the main
        /// constructor.
        /// </summary>
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;
        private ColumnHeader columnHeader3;
        private ColumnHeader columnHeader4;
        private ColumnHeader columnHeader5;
        private ColumnHeader columnHeader6;
        private ColumnHeader columnHeader7;
        private ColumnHeader columnHeader8;
        private ColumnHeader columnHeader9;
        private IContainer components;
        /// <summary>
        /// Shared by listView1 to listView4 and by tabControl1, so an image index means the same
        /// icon everywhere. Fixed icons fill the low indexes and launch appends product icons after
        /// them.
        /// </summary>
        private ImageList imageList1;
        private Label label4;
        /// <summary>
        /// One row per publication. Each Tag is the solution XmlNode that the detail tabs read and
        /// edit, and that the publish handlers copy into requests.
        /// </summary>
        private ListView listView1;
        /// <summary>
        /// Folder list with checkboxes. Each item's Tag is a dossier node whose coche attribute
        /// follows the tick.
        /// </summary>
        private ListView listView2;
        /// <summary>
        /// Runtime connections. Each item's Tag is a connexion node, so a login entered through
        /// listview3_itemactivate updates the publication node.
        /// </summary>
        private ListView listView3;
        /// <summary>
        /// ODBC parameters. Each item's Tag is the XmlAttribute itself, so editing the driver
        /// changes the publication node directly.
        /// </summary>
        private ListView listView4;
        /// <summary>
        /// A single static logger named after this class. The Info calls at the start of the
        /// methods only log the method name.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private Panel panel3;
        private Panel panel4;
        private Panel panel5;
        private Panel panel6;
        private Splitter splitter1;
        /// <summary>
        /// Holds the folders, application-server and ODBC tabs in that order. Tab icons come from
        /// imageList1 through each page's ImageIndex.
        /// </summary>
        private TabControl tabControl1;
        private TabPage tabDossiers;
        private TabPage tabOdbc;
        private TabPage tabAdxSrv;
        /// <summary>
        /// The base constructor receives the module, the report-server document and the config,
        /// which the rest of the class reads back as base fields.
        /// </summary>
        public ReportServerFoldersPanel(ModuleReportServer pmodReportServer, XmlDocument pxmlReportServer, Config pConfig) : base(pmodReportServer, pxmlReportServer, pConfig)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled)
            {
                // Builds the debug text only when debug logging is on, so the ToString of the
                // three arguments is not called otherwise.
                log.Debug("[pmodReportServer=\"" + pmodReportServer + "\",pxmlReportServer=\"" + pxmlReportServer + "\",pConfig=\"" + pConfig + "\"]");
            }
            // Must run before the lines below, because every control they touch is created inside
            // InitializeComponent and is null until then.
            this.InitializeComponent();
            // Every caption is looked up by resource key through _txtHelper, so the designer texts
            // such as "tabPage1" are never shown after this constructor.
            base.label3.Text = base._txtHelper.getText("tbcPublications");
            // The header icon is loaded as an Icon resource and turned into a bitmap because a
            // picture box image is expected.
            this.icoSol.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub32.ico", base._cfgConfig)).ToBitmap();
            this.column1.Text = base._txtHelper.getText("hdrIdSolution");
            this.column2.Text = base._txtHelper.getText("hdrLabelSolution");
            this.column3.Text = base._txtHelper.getText("hdrPublishFolders");
            this.column4.Text = base._txtHelper.getText("hdrLocked");
            this.columnHeader1.Text = base._txtHelper.getText("hdrNameLocal");
            this.columnHeader2.Text = base._txtHelper.getText("hdrPortLocal");
            this.columnHeader3.Text = base._txtHelper.getText("hdrNamePublic");
            this.columnHeader4.Text = base._txtHelper.getText("hdrPortPublic");
            this.columnHeader5.Text = base._txtHelper.getText("hdrUser");
            this.columnHeader6.Text = base._txtHelper.getText("hdrPwd");
            this.columnHeader7.Text = base._txtHelper.getText("hdrAttributes");
            this.columnHeader8.Text = base._txtHelper.getText("hdrId");
            this.columnHeader9.Text = base._txtHelper.getText("hdrValue");
            this.tabDossiers.Text = base._txtHelper.getText("tbcPubFolders");
            this.tabAdxSrv.Text = base._txtHelper.getText("tbcSrvSolution");
            this.tabOdbc.Text = base._txtHelper.getText("tbcSrvOdbc");
            this.label4.Text = base._txtHelper.getText("lblPublishInfo");
            // The order of these Add calls fixes image indexes 0 to 12 that other code uses by
            // number. Index 0 is kept by locked rows in launch, 1 and 2 mark plain and archived
            // folders, 3 to 5 mark connection rows, 6 to 8 are the tab images, and 12 marks
            // read-only ODBC attributes. Inserting or removing an icon here shifts all of them.
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "fld16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "hfld16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "main16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "runtime16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "test16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstfld16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "2servers16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "odbc16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "report16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "doc16.ico", base._cfgConfig));
            this.imageList1.Images.Add((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "verrou16.ico", base._cfgConfig));
            // These indexes point at the seventh, eighth and ninth icons added above.
            this.tabDossiers.ImageIndex = 6;
            this.tabAdxSrv.ImageIndex = 7;
            this.tabOdbc.ImageIndex = 8;
            // The detail tabs and lists stay disabled until afficheSelectedSol shows a row that
            // did not come from the locked branch.
            this.tabDossiers.Enabled = false;
            this.tabAdxSrv.Enabled = false;
            this.tabOdbc.Enabled = false;
            this.listView2.Enabled = false;
            this.listView3.Enabled = false;
            this.listView4.Enabled = false;
        }

        /// <summary>
        /// Builds the controls only. No captions or icons are set and imageList1 stays empty, so
        /// the numeric image indexes used elsewhere have nothing behind them with this constructor.
        /// </summary>
        public ReportServerFoldersPanel()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Builds a fresh publication node for a solution by reading solution.xml and FOLDERS.xml
        /// from the solution's server. Every folder starts with coche="no", and each runtime module
        /// becomes a connection with empty user and password. Returns null after telling the user
        /// what failed, and the alert is closed on every exit path.
        /// </summary>
        public XmlDocument createNewNodeSolution(IAdxSolution pAdxSol)
        {
            // Stays null on every early return. It is assigned only once both remote files have
            // been read and checked.
            XmlDocument document = null;
            try
            {
                // Resolves a server object from the solution's server name. The same object is
                // then loaded by chargeServeur and used for the file session.
                Serveur serveur = ServeurProvider.getServeur(pAdxSol.Server, this._cfgConfig);
                // Closes any alert still open, such as the wait alert launch shows before each
                // row, before chargeServeur runs.
                base._reportScopePane.Console.FastDialog.closeAlert();
                // A false result returns null without any message of its own.
                if (!this._reportCtrl.chargeServeur(serveur, this._cfgConfig))
                {
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    return null;
                }
                // The info alert names the solution, for example "(PROD)". It stays open until one
                // of the closeAlert calls on the exit paths.
                base._reportScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, base._txtHelper.getText("msgUpdateSolution") + "(" + pAdxSol.Name + ")");
                // The file session uses the host, port, user and password held by serveur after
                // chargeServeur.
                SadFsq fsq = new SadFsq(serveur.getHostName(), serveur.getPort(), serveur.getUser(), serveur.getPwd(), this._cfgConfig);
                // connect returns a response string. Anything other than CST_RESPONSE_OK counts as
                // failure, and the session is not used further.
                string str = fsq.connect();
                if (str != AdxServeur.CST_RESPONSE_OK)
                {
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(base._txtHelper.getText("errCantConnect"), base._txtHelper.getText("errCantConnect"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return null;
                }
                // The path separator follows the remote platform: for example, a config path of
                // "/sol/cfg" on Unix gives "/sol/cfg/solution.xml".
                string str2 = "\\";
                if (fsq.PlateForm == ConfigCST.CST_UNIX)
                {
                    str2 = "/";
                }
                byte[] contenu = null;
                // getFile returns a status string and hands the raw file bytes back through
                // contenu.
                str = fsq.getFile(pAdxSol.ConfigPath + str2 + "solution.xml", out contenu);
                if (str != AdxServeur.CST_RESPONSE_OK)
                {
                    fsq.close();
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(base._txtHelper.getText("errCanGetSolution") + "\r\n" + str, base._txtHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return null;
                }
                // StreamReader detects a byte-order mark and otherwise decodes as UTF-8 before the
                // text is parsed.
                StreamReader reader = new StreamReader(new MemoryStream(contenu));
                string xml = reader.ReadToEnd();
                reader.Close();
                XmlDocument document2 = new XmlDocument();
                // LoadXml throws on malformed content. The catch below then reports errUnknow with
                // the parser message.
                document2.LoadXml(xml);
                CAdxSolution solution = new CAdxSolution(this._cfgConfig);
                // fromXml fills the solution object from the parsed document. Only its
                // ComponentApplication status is read here, while the other values come from
                // document2 through XPath.
                solution.fromXml(document2);
                // Only configured solutions can be published; their solution.xml is expected to
                // hold the database and runtime modules read below.
                if (solution.ComponentApplication.Status != CAdxComponentStatus.ACTIVE)
                {
                    fsq.close();
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(base._txtHelper.getText("errSolMustConfigure"), base._txtHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return null;
                }
                byte[] buffer2 = null;
                str = fsq.getFile(pAdxSol.ConfigPath + str2 + "FOLDERS.xml", out buffer2);
                // The file session is no longer needed once both files are read; the extra close
                // in the error branch that follows repeats it.
                fsq.close();
                if (str != AdxServeur.CST_RESPONSE_OK)
                {
                    fsq.close();
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    MessageBox.Show(base._txtHelper.getText("errGetFolders"), base._txtHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return null;
                }
                StreamReader reader2 = new StreamReader(new MemoryStream(buffer2));
                string str4 = reader2.ReadToEnd();
                reader2.Close();
                XmlDocument document3 = new XmlDocument();
                document3.LoadXml(str4);
                document = new XmlDocument();
                // This template fixes the attributes and their order for the odbc node, and
                // afficheSelectedSol lists them in that order on the ODBC tab.
                document.LoadXml("<solution id=\"\" product=\"\"><dossiers/><connexions/><odbc id=\"\" db=\"\" port=\"\" portpublic=\"\" host=\"\" hostnamepublic=\"\" base=\"\" instance=\"\" driver=\"\" /></solution>");
                // The id is the solution name. ButtonAdd_Click, launch and ButtonDel_Click all
                // match publications to local solutions by this value.
                document.DocumentElement.Attributes["id"].InnerText = pAdxSol.Name;
                // The types GEO, INN and ABE are kept as the product; any other type is published
                // as "ADX".
                if (((pAdxSol.Type != "GEO") && (pAdxSol.Type != "INN")) && (pAdxSol.Type != "ABE"))
                {
                    document.DocumentElement.Attributes["product"].InnerText = "ADX";
                }
                else
                {
                    document.DocumentElement.Attributes["product"].InnerText = pAdxSol.Type;
                }
                // Only folders under ACTUAL are taken. For example, a FOLDER with ID "SEED"
                // becomes <dossier id="SEED" coche="no"/>.
                XmlNodeList list = document3.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
                string str5 = "";
                foreach (XmlNode node in list)
                {
                    str5 = str5 + " " + node.Attributes["ID"].InnerText;
                    XmlNode newChild = document.CreateElement("dossier");
                    XmlAttribute node2 = document.CreateAttribute("id");
                    node2.InnerText = node.Attributes["ID"].InnerText;
                    newChild.Attributes.Append(node2);
                    XmlAttribute attribute2 = document.CreateAttribute("coche");
                    attribute2.InnerText = "no";
                    newChild.Attributes.Append(attribute2);
                    // An ORIGINE child marks the folder as an archive of another folder;
                    // afficheSelectedSol shows it as "id (origin)" with the second icon.
                    XmlNode node4 = node.SelectSingleNode("./ORIGINE");
                    if (node4 != null)
                    {
                        // The ORIGINE text is read again instead of reusing node4. Both refer to
                        // the same child.
                        string innerText = node.SelectSingleNode("./ORIGINE").InnerText;
                        XmlAttribute attribute3 = document.CreateAttribute("archiveof");
                        attribute3.InnerText = innerText;
                        newChild.Attributes.Append(attribute3);
                    }
                    // Folders are appended in FOLDERS.xml order, which is the order
                    // afficheSelectedSol lists them.
                    document.SelectSingleNode("/solution/dossiers").AppendChild(newChild);
                }
                // Only modules whose family attribute is RUNTIME become connections. Other
                // families are ignored.
                XmlNodeList list2 = document2.SelectNodes("/solution/module[@family='RUNTIME']");
                foreach (XmlNode node5 in list2)
                {
                    // Each connexion carries the runtime name as id, empty pass and user
                    // attributes, and host and port children whose value sits in their own id
                    // attribute.
                    XmlNode node6 = document.CreateElement("connexion");
                    XmlNode node7 = document.CreateElement("host");
                    XmlNode node8 = document.CreateElement("port");
                    XmlAttribute attribute4 = document.CreateAttribute("id");
                    XmlAttribute attribute5 = document.CreateAttribute("pass");
                    XmlAttribute attribute6 = document.CreateAttribute("user");
                    XmlAttribute attribute7 = document.CreateAttribute("id");
                    XmlAttribute attribute8 = document.CreateAttribute("id");
                    // For a runtime with adxport 1801 the port child becomes <port id="1801"/>. A
                    // runtime without this element makes SelectSingleNode return null, and the
                    // exception ends in the catch below.
                    attribute8.InnerText = node5.SelectSingleNode("./runtime.adxd.adxport").InnerText;
                    // The host is stored as a full host name. This lets launch and the credential
                    // copy compare names that were written in short form on one side.
                    attribute7.InnerText = Serveur.getFullHostName(node5.SelectSingleNode("./component.runtime.servername").InnerText, this._cfgConfig);
                    attribute4.InnerText = node5.Attributes["name"].InnerText;
                    node7.Attributes.Append(attribute7);
                    node8.Attributes.Append(attribute8);
                    node6.AppendChild(node7);
                    node6.AppendChild(node8);
                    node6.Attributes.Append(attribute4);
                    node6.Attributes.Append(attribute5);
                    node6.Attributes.Append(attribute6);
                    // The MAIN runtime is flagged applisrv="yes". launch and afficheSelectedSol
                    // look up exactly one such connection.
                    if (node5.Attributes["type"].InnerText == "MAIN")
                    {
                        XmlAttribute attribute9 = document.CreateAttribute("applisrv");
                        attribute9.InnerText = "yes";
                        node6.Attributes.Append(attribute9);
                    }
                    document.SelectSingleNode("/solution/connexions").AppendChild(node6);
                }
                // The ODBC id is derived from the solution name, for example "ADX_" + "PROD" gives
                // "ADX_PROD".
                document.SelectSingleNode("/solution/odbc").Attributes["id"].InnerText = "ADX_" + pAdxSol.Name;
                // host and hostnamepublic both receive the database server's full name. A
                // solution.xml without a DATABASE module throws here and ends in the catch below.
                document.SelectSingleNode("/solution/odbc").Attributes["host"].InnerText = Serveur.getFullHostName(document2.SelectSingleNode("/solution/module [@family='DATABASE']/component.database.servername").InnerText, this._cfgConfig);
                document.SelectSingleNode("/solution/odbc").Attributes["hostnamepublic"].InnerText = Serveur.getFullHostName(document2.SelectSingleNode("/solution/module [@family='DATABASE']/component.database.servername").InnerText, this._cfgConfig);
                // db is "1" for Oracle (SID and port) and "2" for any other database type
                // (database name and instance); the port is only filled for Oracle.
                if (document2.SelectSingleNode("/solution/module [@family='DATABASE']").Attributes["type"].InnerText == "ORACLE")
                {
                    document.SelectSingleNode("/solution/odbc").Attributes["db"].InnerText = "1";
                    document.SelectSingleNode("/solution/odbc").Attributes["base"].InnerText = document2.SelectSingleNode("/solution/module [@family='DATABASE']/database.adonix.orasid").InnerText;
                    document.SelectSingleNode("/solution/odbc").Attributes["port"].InnerText = document2.SelectSingleNode("/solution/module [@family='DATABASE']/database.software.oraport").InnerText;
                }
                else
                {
                    document.SelectSingleNode("/solution/odbc").Attributes["db"].InnerText = "2";
                    document.SelectSingleNode("/solution/odbc").Attributes["base"].InnerText = document2.SelectSingleNode("/solution/module [@family='DATABASE']/database.adonix.sqlbase").InnerText;
                    document.SelectSingleNode("/solution/odbc").Attributes["instance"].InnerText = document2.SelectSingleNode("/solution/module [@family='DATABASE']/database.adonix.sqlinstance").InnerText;
                }
            }
            catch (Exception exception)
            {
                // Any exception from the lines above ends here: the alert is closed, the message
                // is shown and null is returned, so callers only ever see a complete document or
                // null.
                base._reportScopePane.Console.FastDialog.closeAlert();
                MessageBox.Show(base._txtHelper.getText("errUnknow") + "\r\n" + exception.Message, base._txtHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return null;
            }
            // Normal exit. It closes the info alert opened before the file session.
            base._reportScopePane.Console.FastDialog.closeAlert();
            return document;
        }

        /// <summary>
        /// Fills the three detail tabs from the publication node stored in the row's Tag. Check
        /// events are muted while rows are added, so that pre-ticking a folder does not mark the
        /// panel as modified.
        /// </summary>
        private void afficheSelectedSol(ListViewItem pItemSelected)
        {
            // Muted first, so the ticks applied while filling listView2 do not reach
            // ItemCheckChanged.
            this.bItemCheckOk = false;
            this.listView2.Items.Clear();
            this.listView3.Items.Clear();
            this.listView4.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.tabAdxSrv.Enabled = false;
            this.tabOdbc.Enabled = false;
            this.listView2.Enabled = false;
            this.listView3.Enabled = false;
            this.listView4.Enabled = false;
            // The Tag is either a node rebuilt by createNewNodeSolution or the server's own node,
            // as launch chose for the row. Both shapes have dossiers, connexions and odbc
            // children.
            XmlNode tag = (XmlNode)pItemSelected.Tag;
            string innerText = tag.Attributes["id"].InnerText;
            // Image index 0 is only given to rows from the locked branch of launch; those rows are
            // shown but cannot be edited.
            if (pItemSelected.ImageIndex != 0)
            {
                this.tabDossiers.Enabled = true;
                this.tabAdxSrv.Enabled = true;
                this.tabOdbc.Enabled = true;
                this.listView2.Enabled = true;
                this.listView3.Enabled = true;
                this.listView4.Enabled = true;
            }
            XmlNodeList list = tag.SelectNodes("./dossiers/dossier");
            // Rows are gathered in an ArrayList and added with one AddRange between BeginUpdate
            // and EndUpdate, so the list is redrawn once.
            this.listView2.BeginUpdate();
            ArrayList list2 = new ArrayList();
            foreach (XmlNode node3 in list)
            {
                // Image index 1 is the plain folder icon. Archived folders switch to index 2
                // below.
                int num = 1;
                string str2 = node3.Attributes["id"].InnerText;
                if (node3.Attributes["archiveof"] != null)
                {
                    num = 2;
                    // For example, dossier id="ARCH" with archiveof="SEED" is shown as "ARCH
                    // (SEED)".
                    str2 = str2 + " (" + node3.Attributes["archiveof"].InnerText + ")";
                }
                ListViewItem item = new ListViewItem(str2, num);
                // The Tag ties the checkbox to its dossier node, which ItemCheckChanged updates by
                // row index.
                item.Tag = node3;
                // Only the exact value "yes" ticks the box. Folders rebuilt by
                // createNewNodeSolution start as "no" unless launch marked them.
                if (node3.Attributes["coche"].InnerText == "yes")
                {
                    item.Checked = true;
                }
                list2.Add(item);
            }
            this.listView2.Items.AddRange((ListViewItem[])list2.ToArray(typeof(ListViewItem)));
            this.listView2.EndUpdate();
            // Left null when the node has no applisrv connection; the port found here is compared
            // with each other runtime's port to choose its icon.
            XmlNode mainPort = tag.SelectSingleNode("./connexions/connexion[@applisrv='yes']/port");
            string innerText2 = (mainPort != null) ? mainPort.Attributes["id"].InnerText : null;
            XmlNodeList list3 = tag.SelectNodes("./connexions/connexion");
            foreach (XmlNode node5 in list3)
            {
                ListViewItem item2;
                // Image index 3 is kept only for the applisrv connection. Other runtimes get 4 or
                // 5 below.
                int num2 = 3;
                string str3 = node5.SelectSingleNode("./host").Attributes["id"].InnerText;
                string str4 = node5.SelectSingleNode("./port").Attributes["id"].InnerText;
                string str5 = "";
                string str6 = "";
                string str7 = node5.Attributes["user"].InnerText;
                string str8 = node5.Attributes["pass"].InnerText;
                bool flag = node5.Attributes["applisrv"] != null;
                // For example, with a main port of 1801, a runtime on 1801 gets icon 4 and one on
                // 1802 gets icon 5. When there is no main connection, innerText2 is null and every
                // runtime gets 5.
                if (!flag)
                {
                    // Runtimes that share the main server's port get icon 4; the others get icon
                    // 5.
                    if (str4 == innerText2)
                    {
                        num2 = 4;
                    }
                    else
                    {
                        num2 = 5;
                    }
                }
                // The public name and port columns are always left empty.
                string[] items = new string[] { str3, str4, str5, str6, str7, str8 };
                item2 = new ListViewItem(items, num2);
                item2.Tag = node5;
                this.listView3.Items.Add(item2);
            }
            XmlNode node6 = tag.SelectSingleNode("./odbc");
            // Attributes are listed in document order. For nodes built from the template that is
            // id, db, port, portpublic, host, hostnamepublic, base, instance, driver.
            foreach (XmlAttribute attribute2 in node6.Attributes)
            {
                // The label key is "lblreport" plus the attribute name, for example
                // "lblreportdriver". The second column holds the raw name that
                // listview4_itemactivate tests.
                string[] strArray2 = new string[] { base._txtHelper.getText("lblreport" + attribute2.Name), attribute2.Name, attribute2.InnerText };
                ListViewItem item3 = new ListViewItem(strArray2);
                // The Tag is the XmlAttribute itself, so editing the driver writes into the
                // publication node without any lookup.
                item3.Tag = attribute2;
                // Every attribute except the driver is shown with the padlock icon and grey text;
                // listview4_itemactivate refuses to edit them.
                if (attribute2.Name != "driver")
                {
                    item3.ImageIndex = 12;
                    item3.ForeColor = Color.DimGray;
                }
                this.listView4.Items.Add(item3);
            }
            // Check events count as user changes again from here on.
            this.bItemCheckOk = true;
        }

        /// <summary>
        /// Adds one solution, then sends the full list of publications (existing ones plus the new
        /// one) as a single configuration request, and reloads the panel.
        /// </summary>
        protected virtual void ButtonAdd_Click(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // The dialog lists the solutions from the shared solution list, and SelectedSol is
            // read only after OK.
            FrmLstSol sol = new FrmLstSol(ModuleCtrl.getSolutionListDelegate(), this._cfgConfig);
            if (sol.ShowDialog() == DialogResult.OK)
            {
                IAdxSolution selectedSol = sol.SelectedSol;
                ListViewItem item2 = null;
                // The duplicate test stops at the first row whose id equals the chosen name and
                // shows a warning. Nothing is sent in that case.
                foreach (ListViewItem item3 in this.listView1.Items)
                {
                    // Compares the solution name with the first column, which launch fills with
                    // the publication id.
                    if (item3.SubItems[0].Text == selectedSol.Name)
                    {
                        item2 = item3;
                        MessageBox.Show(base._txtHelper.getText("msgAlreadyPublishedSol"), base._txtHelper.getText("titPublication"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        break;
                    }
                }
                if (item2 == null)
                {
                    // Every existing row's node is copied deeply with ImportNode, so the coche
                    // removal below changes only the request copy and never the nodes behind the
                    // rows.
                    XmlDocument document = new XmlDocument();
                    document.LoadXml("<x3webadmin><request id=\"setadxsols\"><data><solutions/></data></request></x3webadmin>");
                    foreach (ListViewItem item4 in this.listView1.Items)
                    {
                        XmlNode node = document.ImportNode((XmlNode)item4.Tag, true);
                        document.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(node);
                    }
                    // createNewNodeSolution reports its own errors. A null result skips the
                    // request, so nothing is sent and nothing is reloaded.
                    XmlDocument document2 = this.createNewNodeSolution(selectedSol);
                    if (document2 != null)
                    {
                        // The new node has all its folders at coche="no", so the stripping below
                        // removes them all. The solution is therefore published with an empty
                        // dossiers list until folders are ticked and published.
                        XmlNode node2 = document.ImportNode(document2.DocumentElement, true);
                        document.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(node2);
                        // The server request carries only the ticked folders, without their
                        // "coche" marker; unticked folders are removed from this copy only, while
                        // the row tags keep theirs.
                        XmlNodeList list2 = document.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
                        foreach (XmlNode node3 in list2)
                        {
                            if (node3.Attributes["coche"].InnerText == "yes")
                            {
                                node3.Attributes.Remove(node3.Attributes["coche"]);
                            }
                            else
                            {
                                node3.ParentNode.RemoveChild(node3);
                            }
                        }
                        // The request id stays setadxsols. "addadxsols" and the chosen solution
                        // are passed to the configurator as separate arguments.
                        ReportConfigurator configurator = new ReportConfigurator(this._xmlReportServer, "addadxsols", document, selectedSol, this._reportCtrl, this._cfgConfig);
                        AdxFrmProgress progress = new AdxFrmProgress(configurator, this._cfgConfig);
                        progress.StrTitre = base._txtHelper.getText("tipApplyPublish");
                        // The progress dialog is modal. Its trace text is read only after it
                        // closes.
                        progress.ShowDialog();
                        // The trace is written only when this panel has its own trace helper, not
                        // the global one.
                        if (this._traceHelper != Config.GLOBALTRACE)
                        {
                            this._traceHelper.info("------------------------------------------------------------------\r\n" + progress.StrTrace);
                        }
                        // Drops the cached reply so that the refresh below asks the server again.
                        if (this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null)
                        {
                            this._xmlReportServer.DocumentElement.RemoveChild(this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols"));
                        }
                        // The report server is reloaded from its document before the refresh,
                        // which runs with null sender and event arguments.
                        base._reportScopePane.loadReportServer(this._xmlReportServer);
                        this.refresh_ButtonClick(null, null);
                        // Rows are matched by the id attribute of their Tag node. The loop does
                        // not stop at the first match.
                        foreach (ListViewItem item5 in this.listView1.Items)
                        {
                            XmlNode tag = (XmlNode)item5.Tag;
                            string innerText = tag.Attributes["id"].InnerText;
                            // Selects the newly added solution again once the list has been
                            // rebuilt.
                            if (innerText == selectedSol.Name)
                            {
                                this.afficheSelectedSol(item5);
                                item5.Selected = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Unpublishes the selected solution by sending every other publication. It only does this
        /// when the fourth column reads as "no", so locked rows are ignored.
        /// </summary>
        protected virtual void ButtonDel_Click(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Runs only for a selected row whose fourth column equals motNo. launch writes motNo
            // for rebuilt rows and for red fallback rows and motYes for locked rows, so red rows
            // can be removed too.
            if (((this.listView1.SelectedItems != null) && (this.listView1.SelectedItems.Count > 0)) && (this.listView1.SelectedItems[0].SubItems[3].Text == base._txtHelper.getText("motNo")))
            {
                XmlDocument document = new XmlDocument();
                document.LoadXml("<x3webadmin><request id=\"setadxsols\"><data><solutions/></data></request></x3webadmin>");
                // The request holds every publication except the selected one. Sending the
                // remaining list is what removes it.
                foreach (ListViewItem item in this.listView1.Items)
                {
                    if (item != this.listView1.SelectedItems[0])
                    {
                        XmlNode node = document.ImportNode((XmlNode)item.Tag, true);
                        document.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(node);
                    }
                }
                // Same stripping as in the other handlers: ticked folders lose the coche marker
                // and unticked folders are dropped from the copy.
                XmlNodeList list = document.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
                foreach (XmlNode node2 in list)
                {
                    if (node2.Attributes["coche"].InnerText == "yes")
                    {
                        node2.Attributes.Remove(node2.Attributes["coche"]);
                    }
                    else
                    {
                        node2.ParentNode.RemoveChild(node2);
                    }
                }
                // The solution id is read from the selected row's node to find the local solution
                // object passed to the configurator.
                XmlNode tag = (XmlNode)this.listView1.SelectedItems[0].Tag;
                // Throws if the solution is no longer in the local solution list.
                IAdxSolution adxSolution = (IAdxSolution)ModuleCtrl.getSolutionListDelegate()[tag.Attributes["id"].InnerText];
                // "deladxsols" names the action and the solution being removed, while the payload
                // is the setadxsols list without it.
                ReportConfigurator configurator = new ReportConfigurator(this._xmlReportServer, "deladxsols", document, adxSolution, this._reportCtrl, this._cfgConfig);
                AdxFrmProgress progress = new AdxFrmProgress(configurator, this._cfgConfig);
                progress.StrTitre = base._txtHelper.getText("tipApplyPublish");
                progress.ShowDialog();
                if (this._traceHelper != Config.GLOBALTRACE)
                {
                    this._traceHelper.info("------------------------------------------------------------------\r\n" + progress.StrTrace);
                }
                // Removing the cached getadxsols reply makes the next launch ask the server for
                // the new list.
                if (this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null)
                {
                    this._xmlReportServer.DocumentElement.RemoveChild(this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols"));
                }
                base._reportScopePane.loadReportServer(this._xmlReportServer);
                this.refresh_ButtonClick(null, null);
            }
        }

        /// <summary>
        /// Sends every publication with its currently ticked folders and current credentials and
        /// driver.
        /// </summary>
        protected virtual void ButtonPublish_Click(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Every row is sent, including locked and red rows, whose nodes launch tagged with
            // coche="yes" on all their folders.
            XmlDocument document = new XmlDocument();
            document.LoadXml("<x3webadmin><request id=\"setadxsols\"><data><solutions/></data></request></x3webadmin>");
            foreach (ListViewItem item in this.listView1.Items)
            {
                XmlNode node = document.ImportNode((XmlNode)item.Tag, true);
                document.SelectSingleNode("/x3webadmin/request/data/solutions").AppendChild(node);
            }
            // For example, folders A with coche="yes" and B with coche="no" leave only <dossier
            // id="A"/> in the request.
            XmlNodeList list = document.SelectNodes("/x3webadmin/request/data/solutions/solution/dossiers/dossier");
            foreach (XmlNode node2 in list)
            {
                if (node2.Attributes["coche"].InnerText == "yes")
                {
                    node2.Attributes.Remove(node2.Attributes["coche"]);
                }
                else
                {
                    node2.ParentNode.RemoveChild(node2);
                }
            }
            // No solution is passed because the request covers every publication rather than a
            // single one.
            ReportConfigurator configurator = new ReportConfigurator(this._xmlReportServer, "setadxsols", document, null, this._reportCtrl, this._cfgConfig);
            AdxFrmProgress progress = new AdxFrmProgress(configurator, this._cfgConfig);
            progress.StrTitre = base._txtHelper.getText("tipApplyPublish");
            progress.ShowDialog();
            if (this._traceHelper != Config.GLOBALTRACE)
            {
                this._traceHelper.info("------------------------------------------------------------------\r\n" + progress.StrTrace);
            }
            // The cache is dropped after each request, so the list shown afterwards reflects the
            // server's state.
            if (this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null)
            {
                this._xmlReportServer.DocumentElement.RemoveChild(this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols"));
            }
            base._reportScopePane.loadReportServer(this._xmlReportServer);
            this.refresh_ButtonClick(null, null);
        }

        /// <summary>
        /// Menu order is add, remove, publish, separator, refresh, help. The array order decides
        /// it, not the order of creation, and the handlers are the same ones the toolbar uses.
        /// </summary>
        protected override void constructActionMenu()
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            CMenuEntry entry = new CMenuEntry(base._txtHelper.getText("tipAddPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", base._cfgConfig));
            entry.Clicked += new EventHandler(this.ButtonAdd_Click);
            CMenuEntry entry2 = new CMenuEntry(base._txtHelper.getText("tipDelPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", base._cfgConfig));
            entry2.Clicked += new EventHandler(this.ButtonDel_Click);
            CMenuEntry entry4 = new CMenuEntry(base._txtHelper.getText("tipApplyPublish"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", base._cfgConfig));
            entry4.Clicked += new EventHandler(this.ButtonPublish_Click);
            CMenuEntry entry5 = new CMenuEntry();
            entry5.Separator = true;
            // These two entries receive their handler through the constructor instead of the
            // Clicked event.
            CMenuEntry entry7 = new CMenuEntry(base._txtHelper.getText("btnHelp"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", base._cfgConfig), new EventHandler(this.HelpEdit));
            CMenuEntry entry8 = new CMenuEntry(base._txtHelper.getText("btnRefresh"), (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", base._cfgConfig), new EventHandler(this.refresh_ButtonClick));
            base._actionMenu = new CMenuEntry[] { entry, entry2, entry4, entry5, entry8, entry7 };
        }

        /// <summary>
        /// Toolbar order is add, remove, publish, separator, refresh, help. Only the first three
        /// buttons get both a caption and a tooltip.
        /// </summary>
        protected override void contructActionToolBar()
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            CToolBarButton button = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applinew16.ico", base._cfgConfig));
            button.Clicked += new EventHandler(this.ButtonAdd_Click);
            button.ToolTipText = base._txtHelper.getText("tipAddPublish");
            button.Text = base._txtHelper.getText("btnAddPublish");
            CToolBarButton button2 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "applidel16.ico", base._cfgConfig));
            button2.Clicked += new EventHandler(this.ButtonDel_Click);
            button2.ToolTipText = base._txtHelper.getText("tipDelPublish");
            button2.Text = base._txtHelper.getText("btnUnpublish");
            CToolBarButton button4 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "pub16.ico", base._cfgConfig));
            button4.Clicked += new EventHandler(this.ButtonPublish_Click);
            button4.ToolTipText = base._txtHelper.getText("tipApplyPublish");
            button4.Text = base._txtHelper.getText("btnPublish");
            CToolBarButton button5 = new CToolBarButton();
            // A separator button with no icon or handler.
            button5.Separator = true;

            CToolBarButton button7 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", base._cfgConfig), new EventHandler(this.refresh_ButtonClick));
            button7.ToolTipText = base._txtHelper.getText("tipRefreshScreen");
            CToolBarButton button8 = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", base._cfgConfig), new EventHandler(this.HelpEdit));
            button8.ToolTipText = base._txtHelper.getText("tipHelp");
            base._actionToolBar = new CToolBarButton[] { button, button2, button4, button5, button7, button8 };
        }

        /// <summary>
        /// Opens one fixed topic of a compiled help file. If the resource lookup returns null,
        /// nothing is shown.
        /// </summary>
        public void HelpEdit(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            HelpObject obj2 = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", this._cfgConfig);
            if (obj2 != null)
            {
                // A new Button is passed as the parent control argument of ShowHelpTopic.
                obj2.ShowHelpTopic(new Button(), "CONSOLE/SRVEDIT.htm");
            }
        }

        /// <summary>
        /// Keeps the folder node's "coche" attribute in step with its checkbox. The handler does
        /// nothing while bItemCheckOk is false, so that rows ticked while being filled do not count
        /// as changes.
        /// </summary>
        protected virtual void ItemCheckChanged(object sender, ItemCheckEventArgs e)
        {
            // While bItemCheckOk is false, the event is ignored entirely and neither the node nor
            // the modified flag changes.
            if (this.bItemCheckOk)
            {
                // ItemCheck fires before the check state changes, so the new state is read from
                // e.NewValue and not from item.Checked.
                ListViewItem item = this.listView2.Items[e.Index];
                XmlNode tag = (XmlNode)item.Tag;
                // Any user tick marks the panel as modified, even when the box is later set back
                // to its first state.
                base._bHasModif = true;
                if (e.NewValue == CheckState.Checked)
                {
                    tag.Attributes["coche"].InnerText = "yes";
                }
                else
                {
                    tag.Attributes["coche"].InnerText = "no";
                }
            }
        }

        /// <summary>
        /// Creates and lays out the controls and hooks SelectedIndexChanged, ItemCheck and both
        /// ItemActivate handlers. panel2 receives tabControl1, splitter1 and listView1 in that
        /// order; because docking runs in reverse order of the Controls collection, listView1 takes
        /// the top, the splitter sits below it and the tabs fill the rest. ItemActivate fires on
        /// double-click under the default activation setting.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.listView1 = new System.Windows.Forms.ListView();
            this.column1 = new System.Windows.Forms.ColumnHeader();
            this.column2 = new System.Windows.Forms.ColumnHeader();
            this.column3 = new System.Windows.Forms.ColumnHeader();
            this.column4 = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabDossiers = new System.Windows.Forms.TabPage();
            this.panel3 = new System.Windows.Forms.Panel();
            this.listView2 = new System.Windows.Forms.ListView();
            this.panel4 = new System.Windows.Forms.Panel();
            this.label4 = new System.Windows.Forms.Label();
            this.tabAdxSrv = new System.Windows.Forms.TabPage();
            this.panel5 = new System.Windows.Forms.Panel();
            this.listView3 = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.tabOdbc = new System.Windows.Forms.TabPage();
            this.panel6 = new System.Windows.Forms.Panel();
            this.listView4 = new System.Windows.Forms.ListView();
            this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader9 = new System.Windows.Forms.ColumnHeader();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.tabDossiers.SuspendLayout();
            this.panel3.SuspendLayout();
            this.panel4.SuspendLayout();
            this.tabAdxSrv.SuspendLayout();
            this.panel5.SuspendLayout();
            this.tabOdbc.SuspendLayout();
            this.panel6.SuspendLayout();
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
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.column1,
            this.column2,
            this.column3,
            this.column4});
            this.listView1.Dock = System.Windows.Forms.DockStyle.Top;
            this.listView1.FullRowSelect = true;
            this.listView1.HideSelection = false;
            this.listView1.GridLines = true;
            this.listView1.Location = new System.Drawing.Point(3, 3);
            this.listView1.MultiSelect = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(574, 193);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 0;
            this.listView1.View = System.Windows.Forms.View.Details;
            this.listView1.SelectedIndexChanged += new System.EventHandler(this.ListView1SelectedIndexChanged);
            this.column1.Width = 158;
            this.column2.Width = 187;
            this.column3.Width = 168;
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter1.Location = new System.Drawing.Point(3, 196);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(574, 3);
            this.splitter1.TabIndex = 1;
            this.splitter1.TabStop = false;
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabDossiers);
            this.tabControl1.Controls.Add(this.tabAdxSrv);
            this.tabControl1.Controls.Add(this.tabOdbc);
            this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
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
            this.panel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel3.Location = new System.Drawing.Point(0, 0);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(566, 203);
            this.panel3.TabIndex = 0;
            // 
            // listView2
            // 
            this.listView2.CheckBoxes = true;
            this.listView2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView2.FullRowSelect = true;
            this.listView2.Location = new System.Drawing.Point(0, 0);
            this.listView2.MultiSelect = false;
            this.listView2.Name = "listView2";
            this.listView2.Size = new System.Drawing.Size(566, 155);
            this.listView2.SmallImageList = this.imageList1;
            this.listView2.TabIndex = 1;
            this.listView2.View = System.Windows.Forms.View.List;
            this.listView2.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.ItemCheckChanged);
            // 
            // panel4
            // 
            this.panel4.Controls.Add(this.label4);
            this.panel4.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel4.Location = new System.Drawing.Point(0, 155);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(566, 48);
            this.panel4.TabIndex = 0;
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(9, 9);
            this.label4.Name = "label4";
            this.label4.FlatStyle = FlatStyle.System;
            this.label4.Size = new System.Drawing.Size(554, 29);
            this.label4.TabIndex = 0;
            this.label4.Text = "label4";
            // 
            // tabAdxSrv
            // 
            this.tabAdxSrv.Controls.Add(this.panel5);
            this.tabAdxSrv.Location = new System.Drawing.Point(4, 23);
            this.tabAdxSrv.Name = "tabAdxSrv";
            this.tabAdxSrv.Size = new System.Drawing.Size(566, 203);
            this.tabAdxSrv.TabIndex = 1;
            this.tabAdxSrv.Text = "tabPage2";
            // 
            // panel5
            // 
            this.panel5.Controls.Add(this.listView3);
            this.panel5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel5.Location = new System.Drawing.Point(0, 0);
            this.panel5.Name = "panel5";
            this.panel5.Size = new System.Drawing.Size(566, 203);
            this.panel5.TabIndex = 0;
            // 
            // listView3
            // 
            this.listView3.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5,
            this.columnHeader6});
            this.listView3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView3.FullRowSelect = true;
            this.listView3.GridLines = true;
            this.listView3.Location = new System.Drawing.Point(0, 0);
            this.listView3.MultiSelect = false;
            this.listView3.Name = "listView3";
            this.listView3.Size = new System.Drawing.Size(566, 203);
            this.listView3.SmallImageList = this.imageList1;
            this.listView3.TabIndex = 0;
            this.listView3.ItemActivate += new System.EventHandler(listview3_itemactivate);
            this.listView3.View = System.Windows.Forms.View.Details;
            this.columnHeader1.Width = 148;
            this.columnHeader3.Width = 131;
            this.columnHeader5.Width = 145;
            this.columnHeader6.Width = 174;
            // 
            // tabOdbc
            // 
            this.tabOdbc.Controls.Add(this.panel6);
            this.tabOdbc.Location = new System.Drawing.Point(4, 23);
            this.tabOdbc.Name = "tabOdbc";
            this.tabOdbc.Size = new System.Drawing.Size(566, 203);
            this.tabOdbc.TabIndex = 2;
            this.tabOdbc.Text = "tabPage3";
            // 
            // panel6
            // 
            this.panel6.Controls.Add(this.listView4);
            this.panel6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel6.Location = new System.Drawing.Point(0, 0);
            this.panel6.Name = "panel6";
            this.panel6.Size = new System.Drawing.Size(566, 203);
            this.panel6.TabIndex = 0;
            // 
            // listView4
            // 
            this.listView4.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader7,
            this.columnHeader8,
            this.columnHeader9});
            this.listView4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView4.FullRowSelect = true;
            this.listView4.GridLines = true;
            this.listView4.Location = new System.Drawing.Point(0, 0);
            this.listView4.MultiSelect = false;
            this.listView4.Name = "listView4";
            this.listView4.Size = new System.Drawing.Size(566, 203);
            this.listView4.TabIndex = 0;
            this.listView4.View = System.Windows.Forms.View.Details;
            this.listView4.SmallImageList = this.imageList1;
            this.listView4.ItemActivate += new System.EventHandler(listview4_itemactivate);
            this.columnHeader7.Width = 182;
            this.columnHeader8.Width = 95;
            this.columnHeader9.Width = 467;
            // 
            // ReportServerFoldersPanel
            // 
            this.Name = "ReportServerFoldersPanel";
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.tabControl1.ResumeLayout(false);
            this.tabDossiers.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.tabAdxSrv.ResumeLayout(false);
            this.panel5.ResumeLayout(false);
            this.tabOdbc.ResumeLayout(false);
            this.panel6.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Asks for a login on the chosen application server, starting with an empty password. On
        /// success the credentials are written both to the node and to the row, and the password is
        /// shown as text in the sixth column.
        /// </summary>
        protected virtual void listview3_itemactivate(object sender, EventArgs e)
        {
            // Runs when a connection row is activated. The selected row's Tag is the connexion
            // node that receives the new login.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if ((this.listView3.SelectedItems != null) && (this.listView3.SelectedItems.Count > 0))
            {
                XmlNode tag = (XmlNode)this.listView3.SelectedItems[0].Tag;
                // The host comes from the first column, which holds the full host name stored in
                // the node.
                string hostName = this.listView3.SelectedItems[0].SubItems[0].Text;
                Serveur srv = ServeurProvider.getServeur(hostName, this._cfgConfig);
                // The user is prefilled from the fifth column, and the password is cleared so it
                // has to be typed again.
                srv.setUser(this.listView3.SelectedItems[0].SubItems[4].Text);
                srv.setPwd("");
                srv.setPort(this.listView3.SelectedItems[0].SubItems[1].Text);
                // This chargeServeur overload takes a flag and the login window's title and label.
                // Node and row are changed only when it returns true.
                if (this._reportCtrl.chargeServeur(srv, false, base._txtHelper.getText("titReportLogin"), base._txtHelper.getText("lblReportLogin"), this._cfgConfig))
                {
                    tag.Attributes["user"].InnerText = srv.getUser();
                    // The password is stored as entered in the pass attribute and is sent with the
                    // next publish request.
                    tag.Attributes["pass"].InnerText = srv.getPwd();
                    this.listView3.SelectedItems[0].SubItems[4].Text = srv.getUser();
                    this.listView3.SelectedItems[0].SubItems[5].Text = srv.getPwd();
                    base._bHasModif = true;
                }
            }
        }

        /// <summary>
        /// Only the driver attribute can be edited, through a generic input form whose label and
        /// help text are keyed by the current language code.
        /// </summary>
        protected virtual void listview4_itemactivate(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if ((this.listView4.SelectedItems != null) && (this.listView4.SelectedItems.Count > 0))
            {
                // The second column holds the raw attribute name, so the test does not depend on
                // the translated label in the first.
                if (this.listView4.SelectedItems[0].SubItems[1].Text == "driver")
                {
                    // The Tag set in afficheSelectedSol is the driver attribute itself.
                    XmlAttribute tag = (XmlAttribute)this.listView4.SelectedItems[0].Tag;
                    string str = base._txtHelper.getText("lblreportdriver");
                    string str2 = base._txtHelper.getText("ckbDriverOdbc");
                    XmlDocument document = new XmlDocument();
                    // The current driver value is pasted into the XML without escaping, so a value
                    // containing markup characters makes LoadXml throw.
                    document.LoadXml("<param id=\"drivername\"><label></label><info></info><value_current>" + tag.InnerText + "</value_current><value_init>" + tag.InnerText + "</value_init></param>");
                    // The element name is the configured language value in lower case, for example
                    // "EN" gives <en>. The input form looks up the label and help text under that
                    // element.
                    XmlNode newChild = document.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
                    newChild.InnerText = str;
                    document.SelectSingleNode("/param/label").AppendChild(newChild);
                    XmlNode node2 = document.CreateElement(this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
                    node2.InnerText = str2;
                    document.SelectSingleNode("/param/info").AppendChild(node2);
                    XmlDocument document2 = new XmlDocument();
                    // The datatype describes a string value, and its format string is passed to
                    // Frm_Saisie unchanged.
                    document2.LoadXml("<datatype id=\"string\"><type>A</type><format>" + "K:250X" + "</format></datatype>");
                    Frm_Saisie saisie = new Frm_Saisie(document.DocumentElement, document2.DocumentElement, "drivername", this._cfgConfig);
                    if (saisie.ShowDialog() == DialogResult.OK)
                    {
                        // The new value goes into the attribute and the third column. Only
                        // ButtonPublish_Click or another request sends it.
                        tag.InnerText = saisie.StrValue;
                        this.listView4.SelectedItems[0].SubItems[2].Text = tag.InnerText;
                        base._bHasModif = true;
                    }
                }
                else
                {
                    // Every other attribute shows msgLockedParam and stays unchanged.
                    MessageBox.Show(base._txtHelper.getText("msgLockedParam"));
                }
            }
        }

        public override void launch()
        {
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            // Both chargeServeur and connect must succeed before the publication list is
            // requested; on failure the list stays empty.
            Serveur serveur = ServeurProvider.getServeur(this._xmlReportServer.DocumentElement.SelectSingleNode("./module/component.report.servername").InnerText, this._cfgConfig);
            if (this._reportCtrl.chargeServeur(serveur, this._cfgConfig))
            {
                // This session wraps the loaded server object directly, unlike
                // createNewNodeSolution, which passes host, port, user and password.
                SadFsq fsq = new SadFsq(serveur, this._cfgConfig);
                string str = fsq.connect();
                if (str != AdxServeur.CST_RESPONSE_OK)
                {
                    // A failed connect is shown both in the status bar and in a message box with
                    // the server's response appended. No rows are added.
                    base._reportScopePane.Console.StatusText = base._txtHelper.getText("errConnectEchec");
                    MessageBox.Show(base._txtHelper.getText("errConnectEchec") + "\r\n" + str, base._txtHelper.getText("errConnectEchec"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                else
                {
                    // The wait alert stays open while rows are built and is shown again before
                    // each row.
                    base._reportScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, base._txtHelper.getText("msgRecupPub"));
                    XmlDocument document = null;
                    // A reply cached in the report-server document is reused instead of asking the
                    // server again; the add, remove and publish handlers delete this cache so that
                    // the next refresh fetches fresh data.
                    if (this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") != null)
                    {
                        document = new XmlDocument();
                        // The cached x3webadmin element is copied into a new document, so the code
                        // below reads it the same way as a live reply.
                        document.AppendChild(document.ImportNode(this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols/x3webadmin"), true));
                        // Keeps the same success path as a real reply, which returns the text
                        // "OK".
                        str = "OK";
                    }
                    else
                    {
                        // getXmlRequest builds the getadxsols request. AdxAdminRequest returns a
                        // status string and the reply through document, and the cast lets the file
                        // session serve as the admin channel.
                        str = this._reportCtrl.AdxAdminRequest(this._xmlReportServer, (AdxServeur)fsq, this._reportCtrl.getXmlRequest(this._xmlReportServer, "getadxsols"), out document);
                    }
                    if (str == "OK")
                    {
                        // The first successful reply is stored under getadxsols so that later
                        // launches can skip the request.
                        if (this._xmlReportServer.DocumentElement.SelectSingleNode("./getadxsols") == null)
                        {
                            XmlNode node = this._xmlReportServer.CreateElement("getadxsols");
                            node.AppendChild(this._xmlReportServer.ImportNode(document.DocumentElement, true));
                            this._xmlReportServer.DocumentElement.AppendChild(node);
                        }
                        // Each reply solution becomes one row. Rows are added without clearing
                        // listView1, and load is where the list is cleared.
                        XmlNodeList list = document.SelectNodes("/x3webadmin/reply/data/solutions/solution");
                        CAdxSolutionList list2 = ModuleCtrl.getSolutionListDelegate();
                        if (list.Count > 0)
                        {
                            int num;
                            foreach (XmlNode node2 in list)
                            {
                                string str2;
                                string str3;
                                string str4;
                                string str5;
                                IAdxSolution adxSol;
                                XmlDocument solDoc;
                                XmlNodeList list3;
                                ListViewItem item;
                                XmlNodeList list4;
                                XmlNodeList list5;
                                string text;
                                string[] strArray;
                                string str8;
                                string str9;
                                string str10;
                                string str11;
                                XmlAttribute attribute;
                                XmlNodeList list8;
                                XmlAttribute attribute2;
                                // The publication id is the solution name and is used to look the
                                // solution up in the local list.
                                string strId = node2.Attributes["id"].InnerText;
                                str2 = null;
                                try
                                {
                                    // Left null when there is no main application-server
                                    // connection, which then never equals the local server name
                                    // and sends the row to the locked branch.
                                    str2 = Serveur.getFullHostName(node2.SelectSingleNode("./connexions/connexion[@applisrv='yes']/host").Attributes["id"].InnerText, this._cfgConfig);
                                }
                                catch (Exception)
                                {
                                }
                                str3 = "";
                                str4 = "";
                                str5 = "";
                                // The locked column defaults to motNo. Only the locked branch
                                // switches it to motYes.
                                string str6 = base._txtHelper.getText("motNo");
                                // Image index 0 is kept by locked rows, which is how
                                // afficheSelectedSol knows to leave the tabs disabled.
                                num = 0;
                                item = null;
                                // Shown again before each row because createNewNodeSolution closes
                                // the alert on every exit path.
                                base._reportScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait, base._txtHelper.getText("msgRecupPub"));
                                // A publication whose id is not in the local solution list leaves
                                // str3 empty.
                                if (list2.Contains(strId))
                                {
                                    str3 = Serveur.getFullHostName(((IAdxSolution)list2[strId]).Server, this._cfgConfig);
                                }
                                // For example, a local solution on "srv1" and a main host that
                                // both resolve to the same full name lead to a rebuild. An empty
                                // str3 never equals str2, whether str2 holds a name or is null, so
                                // unknown solutions go to the locked branch.
                                if (str3 == str2)
                                {
                                    // Any failure while rebuilding the solution from its server,
                                    // including a null result from createNewNodeSolution, falls
                                    // into the catch below and shows the publication in red with
                                    // its server-side node as the tag.
                                    try
                                    {
                                        // Only reached when the local solution's server equals the
                                        // publication's main application-server host; a mismatch
                                        // (or an unknown solution, which leaves the server empty)
                                        // goes to the locked branch instead.
                                        adxSol = (IAdxSolution)list2[node2.Attributes["id"].InnerText];
                                        solDoc = this.createNewNodeSolution(adxSol);
                                        if (solDoc == null)
                                        {
                                            // Turns the null result into an exception so the red
                                            // fallback branch below handles it the same as any
                                            // other failure.
                                            throw new ApplicationException();
                                        }
                                        list3 = node2.SelectNodes("./dossiers/dossier");
                                        foreach (XmlNode node3 in list3)
                                        {
                                            // Only folders that still exist on the solution side
                                            // are ticked; a published folder that has since
                                            // disappeared is dropped from the rebuilt node and
                                            // from the column text.
                                            if (solDoc.SelectSingleNode("/solution/dossiers/dossier[@id='" + node3.Attributes["id"].InnerText + "']") != null)
                                            {
                                                // Marks the rebuilt folder as ticked, so
                                                // afficheSelectedSol checks it and the publish
                                                // handlers keep it.
                                                solDoc.SelectSingleNode("/solution/dossiers/dossier[@id='" + node3.Attributes["id"].InnerText + "']").Attributes["coche"].InnerText = "yes";
                                                str4 = str4 + " " + node3.Attributes["id"].InnerText;
                                            }
                                        }
                                        list4 = node2.SelectNodes("./connexions/connexion");
                                        foreach (XmlNode current in list4)
                                        {
                                            string str7 = current.Attributes["id"].InnerText;
                                            // Connections are matched by runtime name. Each match
                                            // has its credentials copied only if its host resolves
                                            // to the same full name.
                                            list5 = solDoc.SelectNodes("/solution/connexions/connexion [@id='" + str7 + "']");
                                            foreach (XmlNode node5 in list5)
                                            {
                                                string str12 = node5.SelectSingleNode("./host").Attributes["id"].InnerText;
                                                string str13 = current.SelectSingleNode("./host").Attributes["id"].InnerText;
                                                // Connection credentials are copied only when both
                                                // hosts resolve to the same full name, so a short
                                                // name on one side and a full name on the other
                                                // still match.
                                                if (Serveur.getFullHostName(str12, this._cfgConfig) == Serveur.getFullHostName(str13, this._cfgConfig))
                                                {
                                                    // Copies the saved login into the rebuilt node,
                                                    // which was created with empty user and pass.
                                                    node5.Attributes["user"].InnerText = current.Attributes["user"].InnerText;
                                                    node5.Attributes["pass"].InnerText = current.Attributes["pass"].InnerText;
                                                }
                                            }
                                        }
                                        // The driver is the one editable connection parameter, so
                                        // the server's value replaces the default empty one from
                                        // the rebuilt node.
                                        solDoc.SelectSingleNode("/solution/odbc").Attributes["driver"].InnerText = node2.SelectSingleNode("./odbc").Attributes["driver"].InnerText;
                                        // Only rebuilt rows show the solution label. The other
                                        // branches use str5 as it stands when they reach it.
                                        str5 = adxSol.Label;
                                        // Each solution row appends its own product icon to the
                                        // shared image list, so image indexes from 13 upward
                                        // belong to rows and grow on each launch.
                                        num = this.imageList1.Images.Add(ModuleCtrl.getProductIcon(adxSol.Type, true, this._cfgConfig).ToBitmap(), Color.Transparent);
                                        text = strId;
                                        strArray = new string[4];
                                        strArray[0] = text;
                                        strArray[1] = str5;
                                        strArray[2] = str4;
                                        strArray[3] = str6;
                                        item = new ListViewItem(strArray, num);
                                        // The Tag is the root of the rebuilt document, not a node
                                        // of the reply, so later ImportNode calls take it from a
                                        // different owner document.
                                        item.Tag = solDoc.DocumentElement;
                                    }
                                    catch (Exception)
                                    {
                                        // The server node has no "coche" attribute, so it is added
                                        // as "yes" here; the publish buttons expect every folder
                                        // to carry one and keep only the ticked ones.
                                        list8 = node2.SelectNodes("./dossiers/dossier");
                                        foreach (XmlNode node6 in list8)
                                        {
                                            str4 = str4 + " " + node6.Attributes["id"].InnerText;
                                            // The attribute is created by document, which owns
                                            // node2. Appending an attribute created by another
                                            // document would throw.
                                            attribute = document.CreateAttribute("coche");
                                            attribute.InnerText = "yes";
                                            node6.Attributes.Append(attribute);
                                        }
                                        // The icon is picked from the reply's product attribute
                                        // because no local solution object is available here.
                                        num = this.imageList1.Images.Add(ModuleCtrl.getProductIcon(node2.Attributes["product"].InnerText, true, this._cfgConfig).ToBitmap(), Color.Transparent);
                                        str8 = strId;
                                        str9 = str5;
                                        str10 = str4;
                                        str11 = str6;
                                        strArray = new string[] { str8, str9, str10, str11 };
                                        item = new ListViewItem(strArray, num);
                                        // Red rows keep motNo and image indexes from 13 upward, so
                                        // the tabs are enabled and the row can still be removed.
                                        item.BackColor = Color.Red;
                                        item.ForeColor = Color.White;
                                        // The Tag is the server's node with the coche markers just
                                        // added, so the publish handlers resend it as the server
                                        // holds it.
                                        item.Tag = node2;
                                    }
                                }
                                else
                                {
                                    // Locked branch: the solution is unknown locally or lives on
                                    // another server, so it is shown greyed, marked as locked, and
                                    // keeps image index 0, which afficheSelectedSol reads as
                                    // "disable the detail tabs".
                                    list8 = node2.SelectNodes("./dossiers/dossier");
                                    foreach (XmlNode node9 in list8)
                                    {
                                        str4 = str4 + " " + node9.Attributes["id"].InnerText;
                                        attribute2 = document.CreateAttribute("coche");
                                        attribute2.InnerText = "yes";
                                        node9.Attributes.Append(attribute2);
                                    }
                                    // The fourth column shows motYes, which blocks ButtonDel_Click
                                    // for this row.
                                    str6 = base._txtHelper.getText("motYes");
                                    str8 = strId;
                                    str9 = str5;
                                    str10 = str4;
                                    str11 = str6;
                                    strArray = new string[] { str8, str9, str10, str11 };
                                    // num is still 0 here, giving the locked icon and keeping the
                                    // detail tabs disabled.
                                    item = new ListViewItem(strArray, num);
                                    // Greyed text is the only visual mark of a locked row besides
                                    // its icon.
                                    item.ForeColor = SystemColors.GrayText;
                                    item.Tag = node2;
                                }
                                this.listView1.Items.Add(item);
                            }
                        }
                    }
                    else
                    {
                        // The alert is closed before the error box so it does not stay above it.
                        base._reportScopePane.Console.FastDialog.closeAlert();
                        MessageBox.Show(base._txtHelper.getText("errLoadPubs") + "\r\n" + str, base._txtHelper.getText("errCommandLaunch"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                    // Closes the progress alert whether the request worked or not; the error
                    // branch above has already closed it once before showing the message box.
                    base._reportScopePane.Console.FastDialog.closeAlert();
                    // The file session is closed after the rows are built, whether or not the
                    // request worked.
                    fsq.close();
                }
            }
        }

        /// <summary>
        /// Resets the panel before the base class loads it. If the report component is not
        /// configured, the user is warned and false is returned.
        /// </summary>
        public override bool load()
        {
            // Clears all four lists and disables the tabs, so nothing from a previous load stays
            // visible.
            if (log.IsInfoEnabled)
            {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            this.listView1.Items.Clear();
            this.listView2.Items.Clear();
            this.listView3.Items.Clear();
            this.listView4.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.tabAdxSrv.Enabled = false;
            this.tabOdbc.Enabled = false;
            this.listView2.Enabled = false;
            this.listView3.Enabled = false;
            this.listView4.Enabled = false;
            // A fresh load starts with no pending modification.
            base._bHasModif = false;
            XmlDocument xmlDoc = new XmlDocument();
            // The module element is copied into its own document so fromXml reads it as a
            // standalone XML document.
            xmlDoc.LoadXml(this._xmlReportServer.DocumentElement.SelectSingleNode("./module").OuterXml);
            // The factory builds a REPORT component from the module XML, and its status decides
            // whether loading may continue.
            IAdxComponent component = CAdxComponentFactory.getAdxComponentFromType("REPORT", true, this._cfgConfig).fromXml(xmlDoc);
            if (component.Status != CAdxComponentStatus.ACTIVE)
            {
                // base.load still runs when the component is not active, but the method returns
                // false whatever the base returns.
                base.load();
                MessageBox.Show(base._txtHelper.getText("msgReportNeedConfig"), base._txtHelper.getText("msgReportRecupPub"), MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return false;
            }
            // The base result is returned as it is for an active report component.
            return base.load();
        }

        /// <summary>
        /// Rebuilds the detail tabs for the new selection; with nothing selected they stay empty
        /// and disabled.
        /// </summary>
        private void ListView1SelectedIndexChanged(object sender, EventArgs e)
        {
            // Muted before the lists are cleared, so no check events from clearing or refilling
            // are treated as user changes.
            this.bItemCheckOk = false;
            this.listView2.Items.Clear();
            this.listView3.Items.Clear();
            this.listView4.Items.Clear();
            this.tabDossiers.Enabled = false;
            this.tabAdxSrv.Enabled = false;
            this.tabOdbc.Enabled = false;
            this.listView2.Enabled = false;
            this.listView3.Enabled = false;
            this.listView4.Enabled = false;
            // With single selection, changing rows raises this event once with nothing selected
            // and once for the new row. The first call only clears and disables the tabs.
            if ((this.listView1.SelectedItems != null) && (this.listView1.SelectedItems.Count > 0))
            {
                this.afficheSelectedSol(this.listView1.SelectedItems[0]);
            }
            this.bItemCheckOk = true;
        }

        /// <summary>
        /// Tells the base panel which report screen this is. The getter always returns FOLDERS.
        /// </summary>
        protected override ReportScreenType ScreenType
        {
            get
            {
                if (log.IsInfoEnabled)
                {
                    log.Info(MethodBase.GetCurrentMethod().Name);
                }
                return ReportScreenType.FOLDERS;
            }
        }
    }
}
