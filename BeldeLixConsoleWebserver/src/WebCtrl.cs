/*
 * Controls the web server module of the console: it hands the module, its scope pane and the
 * configuration to the ModuleCtrl base. It keeps the module's toolbar and menu in step with the
 * screen on display, and replaces the console's module panel with one of four result panels.
 * Loading a server goes through the base loader, then stores the server's web version as a version
 * child of the server XML, so later loads skip the remote query. getXmlValueFromComponent merges a
 * component's current values into a parameter dictionary by rebuilding four value children on each
 * parameter. createNewNodeSolution connects to a solution's server, reads its solution and folder
 * XML files and builds a new solution document from their modules; on each failure it shows a
 * message box and returns null.
 */
using log4net;
using System;
using System.ComponentModel;
using System.IO;
using System.Net.NetworkInformation;
using System.Resources;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Webserver.ResultPanes;
namespace BeldeLix.Console.Webserver {
	/// <summary>
	/// Relies on the base fields _console, _cfgConfig, _traceHelper and _textHelper, which the
	/// constructor fills, so every method below assumes construction completed.
	/// </summary>
	public class WebCtrl : ModuleCtrl 
	{

		#region Var Privées

		/// <summary>
		/// Shared by all instances; each call is wrapped in an Is...Enabled check so the string
		/// concatenation only runs when that level is on.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		/// <summary>
		/// Set only by the constructor; the toolbar, menu and every result panel are reached
		/// through this module.
		/// </summary>
		private ModuleWebServer _moduleWebServer;
		private WebScopePane _moduleWebScopePane;

		#endregion
		#region Constructeurs

		/// <summary>
		/// Besides passing its arguments to the base, it assigns the console, configuration, trace
		/// helper and text helper itself. The console is read from the scope pane, so a null scope
		/// pane throws here.
		/// </summary>
		public WebCtrl(ModuleWebServer pmoduleWebServer, WebScopePane pmoduleWebScopePane, Config pcfgConfig) : base(pmoduleWebServer,pmoduleWebScopePane,pcfgConfig)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled) {
				log.Debug("[pmoduleWebServer=\"" + pmoduleWebServer + "\",pmoduleWebScopePane=\"" + pmoduleWebScopePane + "\",pcfgConfig=\"" + pcfgConfig + "\"]");
			}
			this._moduleWebServer = pmoduleWebServer;
			this._moduleWebScopePane = pmoduleWebScopePane;
			this._console = pmoduleWebScopePane.Console;
			this._cfgConfig = pcfgConfig;
			this._traceHelper = _cfgConfig.MODULETRACE;
			this._textHelper = RessourceHelper.getText(this._cfgConfig);
		}

		#endregion
		#region Méthodes Publiques ihm Component
		/// <summary>
		/// Update barres de menu en fonction de l'écran affiché
		/// </summary>

		public void updateModuleMenuAndToolBar(WebServerScreenType pScreenType)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled) {
				log.Debug("[pScreenType=\"" + pScreenType + "\"]");
			}
			// Every button and entry is cleared first, so at most one pair is marked after the
			// switch; a screen type not named in the switch leaves all of them cleared.
			IToolBarButton[] t = _moduleWebServer.ModuleToolBar;
			for (int i=0;i<t.Length;i++)
			{ 
				t[i].Pushed = false;
			}
			IMenuEntry[] m = _moduleWebServer.ModuleMenu;
			for (int i=0;i<m.Length;i++)
			{ 
				m[i].Checked = false;
			}

			// Toolbar button n is paired with child n of the first menu entry, using 3 to 6 for
			// the four screens; for example FOLDERS pushes button 5 and checks child 5. The
			// toolbar needs at least seven buttons and the first menu entry at least seven
			// children, or the indexing throws.
			switch (pScreenType)
			{
			case WebServerScreenType.WEBSERVER:
				t[3].Pushed = true;
				m[0].Childs[3].Checked = true;
				break;
			case WebServerScreenType.SERVICES:
				t[4].Pushed = true;
				m[0].Childs[4].Checked = true;
				break;
			case WebServerScreenType.FOLDERS:
				t[5].Pushed = true;
				m[0].Childs[5].Checked = true;
				break;
			case WebServerScreenType.WEBSERVICES:
				t[6].Pushed = true;
				m[0].Childs[6].Checked = true;
				break;
			}			
			// The arrays are assigned back through the module's properties so that the module
			// receives the changed states.
			_moduleWebServer.ModuleToolBar = t;
			_moduleWebServer.ModuleMenu = m;
		}
		#endregion
		#region Methodes Privées Manipulation du Serveur
		/// <summary>
		/// Chargement d'un serveur WEB dans le scope
		/// </summary>
		/// <param name="pxmlWebServer">Fichier Xml du serveur WEB</param>

		public bool loadWebServer(XmlDocument pxmlWebServer	)
		{
	        if (log.IsInfoEnabled) {
                log.Info(MethodBase.GetCurrentMethod().Name);
            }
            if (log.IsDebugEnabled) {
                log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");
            }
			// Goes through loadServer, which this class overrides, so the version lookup below
			// also runs for this entry point.
			return loadServer(pxmlWebServer);
		}		
		/// <summary>
		/// Runs the base loader first and returns false at once if it fails; otherwise it makes
		/// sure pxmlServer carries a version child, and returns false only when that version cannot
		/// be obtained.
		/// </summary>
		public override bool loadServer(XmlDocument pxmlServer	)
		{
			if (base.loadServer(pxmlServer)) 
			{
				_console.FastDialog.alert(IConsoleAlertIcon.Info, _textHelper.getText("msgLoadWebServerVersion")); 
				XmlDocument xdoc = new XmlDocument();
				// The module child is copied into a document of its own so CAdxComponent receives
				// it as the root; a server XML without a module child makes SelectSingleNode
				// return null and this line throws.
				xdoc.LoadXml(pxmlServer.DocumentElement.SelectSingleNode("./module").OuterXml);
				CAdxComponent c=new CAdxComponent(xdoc,_cfgConfig);
				String webversion = "";
				// A version child already present acts as a cache, and no server query is made.
				if (pxmlServer.DocumentElement.SelectSingleNode("./version")!=null)
				{
					webversion = pxmlServer.DocumentElement.SelectSingleNode("./version").InnerText;	
				}
				else
				{
					// When the query fails, the info alert is closed before the modal error box so
					// the two do not overlap, and the XML is left unchanged.
					if (!getWebServerVersion(c,out webversion,true,_cfgConfig))
					{
						_console.FastDialog.closeAlert();
						MessageBox.Show(_textHelper.getText("errCanGetWebServerVersion"),_textHelper.getText("msgLoadWebServerVersion"), MessageBoxButtons.OK , MessageBoxIcon.Error);  
						return false;
					}
					if (pxmlServer.DocumentElement.SelectSingleNode("./version")!=null)
					{
						pxmlServer.DocumentElement.RemoveChild(pxmlServer.DocumentElement.SelectSingleNode("./version"));
					}
					// The version is appended to the caller's document in place, so loading the
					// same XmlDocument again takes the cached branch above.
					XmlNode xnvers = pxmlServer.CreateElement("version");
					xnvers.InnerText = webversion;
					pxmlServer.DocumentElement.AppendChild(xnvers);
				}
			}
			else
			{
				return false;
			}
			return true;
		}

		#endregion
		#region Methodes Privées Chargement Resultats
		/// <summary>
		/// Chargement d'un serveur WEB dans le scope
		/// </summary>
		/// <param name="pxmlWebServer">Fichier Xml du serveur WEB</param>
		public void loadWebServerResultPane(XmlDocument pxmlWebServer	)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}	
	
			if (log.IsDebugEnabled) {
				log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");
			}	

			// If the current panel refuses to unload, nothing else happens and the current screen
			// stays.
			if (_console.unloadModulePanel())
			{
				// Unlike the three methods below, this pane always loads the server again through
				// the scope pane before the panel is built.
				if (_moduleWebScopePane.loadWebServer(pxmlWebServer))
				{
					_console.setModulePanel(new WebServerPanel(_moduleWebServer,pxmlWebServer,_cfgConfig));
				}
			}
		}
		/// <summary>
		/// Chargement des WebServices d'un serveur WEB
		/// </summary>
		/// <param name="pxmlWebServer">Fichier Xml du serveur WEB</param>
		public void loadServicesResultPane(XmlDocument pxmlWebServer	)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}	
	
			if (log.IsDebugEnabled) {
				log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");
			}	
	
			if (_console.unloadModulePanel())
			{
				// Short-circuit: when the server XML already has a module child the scope pane is
				// not asked to load it; otherwise the panel is built only if that load succeeds.
				if (pxmlWebServer.DocumentElement.SelectSingleNode("./module")!=null || _moduleWebScopePane.loadWebServer(pxmlWebServer))
				{
					_console.setModulePanel(new WebServerServicesPanel(_moduleWebServer,pxmlWebServer,_cfgConfig));
				}
			}
		}
		/// <summary>
		/// Chargement des Dossiers d'un serveur WEB
		/// </summary>
		/// <param name="pxmlWebServer">Fichier Xml du serveur WEB</param>
		public void loadFoldersResultPane(XmlDocument pxmlWebServer	)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}	
	
			if (log.IsDebugEnabled) {
				log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");
			}	

			if (_console.unloadModulePanel())
			{
				// Same gate as the services pane: an already present module child skips the load.
				if (pxmlWebServer.DocumentElement.SelectSingleNode("./module")!=null ||  _moduleWebScopePane.loadWebServer(pxmlWebServer))
				{
					_console.setModulePanel(new WebServerFoldersPanel(_moduleWebServer,pxmlWebServer,_cfgConfig));
				}
			}
		}
		/// <summary>
		/// Chargement des WebServices d'un serveur WEB
		/// </summary>
		/// <param name="pxmlWebServer">Fichier Xml du serveur WEB</param>
		public void loadWebServicesResultPane(XmlDocument pxmlWebServer	)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}	
	
			if (log.IsDebugEnabled) {
				log.Debug("[pxmlWebServer=\"" + pxmlWebServer + "\"]");
			}	
	
			if (_console.unloadModulePanel())
			{
				// Same gate as the services pane, followed by the web services panel.
				if (pxmlWebServer.DocumentElement.SelectSingleNode("./module")!=null ||  _moduleWebScopePane.loadWebServer(pxmlWebServer))
				{
					_console.setModulePanel(new WebServerWebServicesPanel(_moduleWebServer,pxmlWebServer,_cfgConfig));
				}
			}
		}
		#endregion
		#region Méthodes Privées exotiques
		/// <summary>
		/// Edits pxmlDictionnary in place and returns the same instance. For every param it
		/// rebuilds the children value_current, value_init, changed and updated from the matching
		/// child of pxmlComponentValues, and it may add empty children to pxmlComponentValues. Any
		/// failure is logged and rethrown wrapped in an ApplicationException.
		/// </summary>
		public virtual XmlDocument getXmlValueFromComponent(XmlDocument pxmlDictionnary, XmlNode pxmlComponentValues)
		{
			if (log.IsInfoEnabled) {
				log.Info(MethodBase.GetCurrentMethod().Name);
			}
			if (log.IsDebugEnabled) {
				log.Debug("[pxmlDictionnary=\"" + pxmlDictionnary + "\",pxmlComponentValues=\"" + pxmlComponentValues + "\"]");
			}
			XmlDocument dictOut = null;

			try
			{

				XmlNodeList dict = pxmlDictionnary.SelectNodes("/x3webadmin/reply/data/params/param");
				// The same four names are both removed and then recreated on each parameter.
				string[] unwantednodes = {"value_current","value_init","changed","updated"};
				foreach (XmlNode paramnode in dict)
				{
					// A param without an id attribute throws here, and control goes to the catch
					// at the end, which wraps the exception.
					string sParam = paramnode.Attributes["id"].Value;
					if (log.IsDebugEnabled) {
						log.Debug(String.Format("Checking unwanted value \"{0}\" in report dictionary !", paramnode.Name));
					}
					foreach (string i in unwantednodes)
					{
						//Vérification de la présence noeud de valeur non voulu
						XmlNode valuenode = paramnode.SelectSingleNode("./"+ i);
						if (valuenode !=null)
						{
							if (log.IsErrorEnabled) {
								log.Error(String.Format("Deleting unwanted value \"{0}\" in dictionary ", valuenode.Name));
							}
							_traceHelper.error(String.Format(this._textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire"), valuenode.Name));
							// Removing old copies before the names are added back leaves one child
							// of each name per parameter, so running the method twice on one
							// dictionary does not duplicate them.
							paramnode.RemoveChild(valuenode);
						}
					}
					if (log.IsInfoEnabled) {
						log.Debug(String.Format("Adding current value \"{0}\" in dictionary", paramnode.Name));
					}
					foreach (string i in unwantednodes)
					{
						XmlElement valuenode = pxmlDictionnary.CreateElement(i);
						String svalact="";
						try
						{
							// A parameter missing from the component values makes SelectSingleNode
							// return null, and the resulting exception is caught. An empty element
							// with that name is appended to pxmlComponentValues, so the value
							// counts as empty and the later passes for the same parameter find
							// that element.
							svalact = pxmlComponentValues.SelectSingleNode("./"+sParam).InnerText;
						}
						catch (Exception)
						{
							XmlElement xea = pxmlComponentValues.OwnerDocument.CreateElement(sParam);
							xea.InnerText="";
							pxmlComponentValues.AppendChild(xea);
						}
						// svalobj is always equal to svalact here, and the comparisons in the
						// switch below depend on that.
						String svalobj=svalact;
						String sdefaut="";
						// The default comes from a default child, or else from a valueinit child
						// (not value_init); with neither, it stays empty.
						if (paramnode.SelectSingleNode("./default")!=null)
						{
							sdefaut = paramnode.SelectSingleNode("./default").InnerText;
						}
						else if (paramnode.SelectSingleNode("./valueinit")!=null)
						{
							sdefaut = paramnode.SelectSingleNode("./valueinit").InnerText;
						}

						switch (i)
						{
							// Example: id port, no port child in the component values, default 80
							// gives value_current 80. With a component value of 8080 the result is
							// 8080, whatever the default.
							case "value_current":
								if (svalobj =="" ||svalobj == null)
								{
									if (svalact ==svalobj && sdefaut!="")
									{
										valuenode.InnerText = sdefaut;
										break;
									}
								}
								valuenode.InnerText = svalobj;
								break;
							// value_init always records the raw component value, empty when the
							// child was missing.
							case "value_init":
								valuenode.InnerText = svalact;
								break;
							case "changed":
								// True only when the value is empty and a default exists. In the
								// example above, changed is True because 80 was filled in from the
								// default.
								if (svalobj == "" && svalobj == svalact && sdefaut !="")
								{
									valuenode.InnerText = bool.TrueString;
								}
								else
								{
									valuenode.InnerText = bool.FalseString;
								}
								break;
							case "updated":
								// As svalobj equals svalact, this comparison holds and updated is
								// written as False.
								if (svalact==svalobj)
								{
									valuenode.InnerText = bool.FalseString;
								}
								else
								{
									valuenode.InnerText = bool.TrueString;
								}
								break;
						}
						paramnode.AppendChild(valuenode);
					}
				}
                // Assigned only after all parameters are processed, so an exception never returns
                // a partly filled result; the dictionary itself may already be modified, though.
                dictOut = pxmlDictionnary;
            }
			catch (Exception e)
			{
				this._traceHelper.error(this._textHelper.getText("errLoadWebServicesDict"));
				if (log.IsErrorEnabled) {
					log.Error("Error loading webservices dictionary !",e);
				}
				// The text-helper message is followed by the original message on a new line, and
				// the original exception is kept as the inner exception.
				throw new ApplicationException(this._textHelper.getText("errLoadDict") + "\r\n" + e.Message ,e);
			}
			return dictOut;
		}
		#endregion

		#region "Publication depuis Sadm"
		/// <summary>
		/// Builds the solution node for publishing pAdxSol on the web server described by
		/// pxmlServer. Every failure closes the wait alert, shows a message box and returns null; a
		/// successful run closes the alert and returns the new document.
		/// </summary>
		public XmlDocument createNewNodeSolution(XmlDocument pxmlServer,IAdxSolution pAdxSol)
		{
			XmlDocument newsol = null;
			try
			{
				Serveur srv= ServeurProvider.getServeur(pAdxSol.Server,this._cfgConfig);
				_moduleWebScopePane.Console.FastDialog.closeAlert();
				// Only a successful chargeServeur leads to the wait alert showing the solution
				// name; otherwise the method stops with null.
				if (chargeServeur(srv,_cfgConfig))
				{		
					_moduleWebScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Wait,this._textHelper.getText("msgUpdateSolution")+ "(" + pAdxSol.Name +")"); 
				}
				else
				{
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					return null;
				}

				// The SadFsq connection fetches both configuration files. It is closed after the
				// second fetch or on the early returns that follow a successful connect.
				SadFsq msvrGetSolutionFile= new SadFsq(srv.getHostName(), srv.getPort(),srv.getUser(),srv.getPwd(),_cfgConfig);
				String retour = ((AdxServeur)msvrGetSolutionFile).connect();
				if (retour != AdxServeur.CST_RESPONSE_OK)
				{
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errCantConnect"),this._textHelper.getText("errCantConnect"), MessageBoxButtons.OK , MessageBoxIcon.Error);  
					return null;
				}
				// The path separator follows the server platform: with ConfigPath /opt/S1 on a
				// CST_UNIX server the file read is /opt/S1/solution.xml, on any other platform
				// ConfigPath\solution.xml.
				String spath = "\\";
				if (((Serveur)msvrGetSolutionFile).PlateForm == ConfigCST.CST_UNIX)
				{
					spath = "/";
				}	
				Byte[] bufXMLSol =null;
				retour = msvrGetSolutionFile.getFile(pAdxSol.ConfigPath+spath+"solution.xml",out bufXMLSol);
				if (retour != AdxServeur.CST_RESPONSE_OK)
				{
					((AdxServeur)msvrGetSolutionFile).close();
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errCanGetSolution")+ "\r\n"+retour, this._textHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Error); 
					return null;
				}
    

				// StreamReader with no encoding given reads the bytes as UTF-8 unless a byte order
				// mark says otherwise.
				StreamReader reader = new StreamReader(new MemoryStream(bufXMLSol));
				string xmlsol = reader.ReadToEnd();  
				reader.Close();
				XmlDocument xsol = new XmlDocument();
				xsol.LoadXml(xmlsol);
				CAdxSolution cSol = new CAdxSolution(_cfgConfig);
				cSol.fromXml(xsol);
				// The solution is only published when its application component is ACTIVE and has
				// a non-empty application.http.alias; otherwise a specific error is shown.
				if (cSol.ComponentApplication.Status!=CAdxComponentStatus.ACTIVE)
				{
					((AdxServeur)msvrGetSolutionFile).close();
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errSolMustConfigure"), this._textHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Error); 
					return null;
				}
				if (cSol.ComponentApplication.dictionnaryGet("application.http.alias") =="")
				{
					((AdxServeur)msvrGetSolutionFile).close();
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errWebHttpAppli"), this._textHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Error); 
					return null;
				}

				Byte[] bufXMLFolders =null;
				retour = msvrGetSolutionFile.getFile(pAdxSol.ConfigPath+spath+"FOLDERS.xml",out bufXMLFolders);
				((AdxServeur)msvrGetSolutionFile).close();
				if (retour != AdxServeur.CST_RESPONSE_OK)
				{
					_moduleWebScopePane.Console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errGetFolders"), this._textHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Error); 
					return null;
				}
    
				StreamReader readerFld = new StreamReader(new MemoryStream(bufXMLFolders));
				string xmlfolders = readerFld.ReadToEnd();  
				readerFld.Close();
				XmlDocument xfolders = new XmlDocument();
				xfolders.LoadXml(xmlfolders);

				newsol = new XmlDocument();
				// The skeleton holds the dossiers and connexions containers and an http element
				// whose attributes are filled at the end of the method.
				newsol.LoadXml("<solution id=\"\" product=\"\"><dossiers/><connexions/><http filepath=\"\" hostname=\"\" hostnamepublic=\"\" httpalias=\"\" networkpath=\"\" portnum=\"\" portpublicof=\"\" /></solution>");
				//créer la solution
				newsol.DocumentElement.Attributes["id"].InnerText = pAdxSol.Name;

				// Types GEO, INN and ABE are written as they are; any other type gets product ADX.
				if (pAdxSol.Type != "GEO" && pAdxSol.Type != "INN" && pAdxSol.Type != "ABE")
				{
					newsol.DocumentElement.Attributes["product"].InnerText = "ADX";
				}
				else
				{
					newsol.DocumentElement.Attributes["product"].InnerText = pAdxSol.Type;
				}
				if (xfolders.DocumentElement.Attributes["versolsup"] != null)
				{
					XmlAttribute vers = newsol.CreateAttribute("versolsup");
					vers.InnerText = xfolders.DocumentElement.Attributes["versolsup"].InnerText;
					newsol.DocumentElement.Attributes.Append(vers);
				}
				//Rajouter les dossiers sur Actuals
				XmlNodeList xndos = xfolders.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
				// Each ACTUAL folder becomes a dossier with coche set to no; archiveof is added
				// only when an ORIGINE child exists. The LANGS text is spliced into InnerXml as
				// markup, so a missing LANGS child or malformed content throws and ends in the
				// catch.
				foreach(XmlNode xn in xndos)
				{
					XmlNode folder = newsol.CreateElement("dossier");
					XmlAttribute id = newsol.CreateAttribute("id");
					id.InnerText = xn.Attributes["ID"].InnerText;
					folder.Attributes.Append(id);
					XmlAttribute coche = newsol.CreateAttribute("coche");
					coche.InnerText = "no";
					folder.Attributes.Append(coche);
					XmlNode xna = xn.SelectSingleNode("./ORIGINE");
					if (xna !=null)
					{	
						string origine = xn.SelectSingleNode("./ORIGINE").InnerText;
						XmlAttribute arch = newsol.CreateAttribute("archiveof");
						arch.InnerText = origine;
						folder.Attributes.Append(arch);
					}
					//Ajout dossier
					folder.InnerXml = "<langs>" + xn.SelectSingleNode("./LANGS").InnerText + "</langs>";
					newsol.SelectSingleNode("/solution/dossiers").AppendChild(folder);

				}
				//Parcours des modules d'une solution 	 
				XmlNodeList xnmodlst = xsol.SelectNodes("/solution/module[@family='RUNTIME']");
				foreach(XmlNode xn in xnmodlst)
				{
					// Only RUNTIME modules whose install status equals active, ignoring case,
					// produce a connexion; its user and pass attributes are created empty.
					if (String.Compare(xn.SelectSingleNode("./component.runtime.installstatus").InnerText,"active",true) == 0)
					{
						//créer connexion xtrnet
						XmlNode conn = newsol.CreateElement("connexion");
						XmlNode hostnode = newsol.CreateElement("host");
						XmlNode portnode = newsol.CreateElement("port");
						XmlAttribute connid = newsol.CreateAttribute("id");
						XmlAttribute connpass = newsol.CreateAttribute("pass");
						XmlAttribute connuser = newsol.CreateAttribute("user");
						XmlAttribute hostnodeid = newsol.CreateAttribute("id");
						XmlAttribute portnodeid = newsol.CreateAttribute("id");
						portnodeid.InnerText = xn.SelectSingleNode("./runtime.adxd.adxport").InnerText;
						hostnodeid.InnerText = Serveur.getFullHostName(xn.SelectSingleNode("./component.runtime.servername").InnerText,_cfgConfig);
						// Example: solution S1, runtime server h1 resolved by getFullHostName to
						// h1.local, port 17000 gives id S1_h1.local_17000.
						connid.InnerText = pAdxSol.Name + "_" + hostnodeid.InnerText + "_" + portnodeid.InnerText;
						hostnode.Attributes.Append(hostnodeid);
						portnode.Attributes.Append(portnodeid);
						conn.AppendChild(hostnode);
						conn.AppendChild(portnode);
						conn.Attributes.Append(connid);
						conn.Attributes.Append(connpass);
						conn.Attributes.Append(connuser);
						// The MAIN runtime module's connexion gets applisrv yes.
						if (xn.Attributes["type"].InnerText == "MAIN")
						{
							XmlAttribute xa = newsol.CreateAttribute("applisrv");
							xa.InnerText = "yes";
							conn.Attributes.Append(xa);
						}
						newsol.SelectSingleNode("/solution/connexions").AppendChild(conn);
					}
				}
				//créer exalead
				XmlNode xnmodexalead = xsol.SelectSingleNode("/solution/module[@family='EXALEAD' and @type='MASTER']");
				// Only the MASTER module of this family is used: hostname and hostnamepublic both
				// take its server name and the version attribute stays empty.
				if (xnmodexalead!=null)
				{
					XmlDocument xexa = new XmlDocument();
					xexa.LoadXml("<exalead hostname=\"\"  hostnamepublic=\"\" port=\"\"   version=\"\"/>");
					xexa.DocumentElement.Attributes["hostname"].InnerText = xnmodexalead.SelectSingleNode("./component.exalead.servername").InnerText;
					xexa.DocumentElement.Attributes["hostnamepublic"].InnerText = xnmodexalead.SelectSingleNode("./component.exalead.servername").InnerText;
					xexa.DocumentElement.Attributes["port"].InnerText = xnmodexalead.SelectSingleNode("./exalead.tools.baseport").InnerText;
					XmlNode nodeExalead = newsol.ImportNode(xexa.DocumentElement,true);
					newsol.SelectSingleNode("/solution").AppendChild(nodeExalead);
				}
				// The web version comes from the module already loaded into pxmlServer; without
				// that component.web.version child this throws and ends in the catch.
				String webversion = pxmlServer.DocumentElement.SelectSingleNode("./module/component.web.version").InnerText;
				// A web version starting with V14 or 14 gets no boserver node at all; any other
				// version gets one node per BUSOBJ module.
				if  (!webversion.StartsWith("V14") && !webversion.StartsWith("14")) 
				{
					XmlNodeList xnmodbo = xsol.SelectNodes("/solution/module[@family='BUSOBJ']");
					XmlDocument xbo = new XmlDocument();
					xbo.LoadXml("<boserver on=\"\" hostname=\"\" hostnamepublic=\"\" port=\"\" contexte=\"\" version=\"\" />");
					foreach (XmlNode xnbos in xnmodbo)
					{	 
						XmlNode nodeBo = newsol.ImportNode(xbo.DocumentElement,true);
						nodeBo.Attributes["on"].InnerText = "yes";
						if (xnbos.SelectSingleNode("./component.busobj.servername")!=null)
						{
							nodeBo.Attributes["hostname"].InnerText = xnbos.SelectSingleNode("./component.busobj.servername").InnerText;
							nodeBo.Attributes["hostnamepublic"].InnerText = xnbos.SelectSingleNode("./component.busobj.servername").InnerText;
						}
						if (xnbos.SelectSingleNode("./busobj.tomcat.port")!=null)
						{
							nodeBo.Attributes["port"].InnerText = xnbos.SelectSingleNode("./busobj.tomcat.port").InnerText;
						}
						// Versions starting with V5, V15 or 15 use the longer contexte path; all
						// others use the short one.
						if (webversion.StartsWith("V5") || webversion.StartsWith("V15") || webversion.StartsWith("15"))
						{
							nodeBo.Attributes["contexte"].InnerText = "/businessobjects/enterprise115/desktoplaunch/";
						}
						else
						{
							nodeBo.Attributes["contexte"].InnerText = "/businessobjects/";
						}

						if (xnbos.SelectSingleNode("./busobj.cms.version")!=null)
						{
							nodeBo.Attributes["version"].InnerText = xnbos.SelectSingleNode("./busobj.cms.version").InnerText;
						}
						newsol.SelectSingleNode("/solution").AppendChild(nodeBo);	
					}
					// With no BUSOBJ module, one boserver node with every attribute empty is still
					// added.
					if (xnmodbo.Count ==0)
					{
						XmlNode nodeBo = newsol.ImportNode(xbo.DocumentElement,true);
						newsol.SelectSingleNode("/solution").AppendChild(nodeBo);	
					}
				}
				//Liste des serveurs Printers
				XmlNodeList xnmodrpt = xsol.SelectNodes("/solution/module[@family='REPORT']");
				XmlDocument xrpt = new XmlDocument();
				xrpt.LoadXml("<printserver id=\"\" hostname=\"\" hostnamepublic=\"\" portnum=\"\" portpublicof=\"\" selected=\"no\" />");
				// One printserver per REPORT module, with each attribute filled only when the
				// matching child exists; selected always starts as no.
				foreach (XmlNode xnbos in xnmodrpt)
				{	 
					XmlNode nodeRpt = newsol.ImportNode(xrpt.DocumentElement,true);
					nodeRpt.Attributes["id"].InnerText = xnbos.Attributes["name"].InnerText;
					if (xnbos.SelectSingleNode("./component.report.servername")!=null)
					{
						nodeRpt.Attributes["hostname"].InnerText = xnbos.SelectSingleNode("./component.report.servername").InnerText;
					}
					if (xnbos.SelectSingleNode("./report.service.publichost")!=null)
					{
						nodeRpt.Attributes["hostnamepublic"].InnerText = xnbos.SelectSingleNode("./report.service.publichost").InnerText;
					}
					if (xnbos.SelectSingleNode("./report.service.printport")!=null)
					{
						nodeRpt.Attributes["portnum"].InnerText = xnbos.SelectSingleNode("./report.service.printport").InnerText;
					}
					if (xnbos.SelectSingleNode("./report.service.publicprintport")!=null)
					{
						nodeRpt.Attributes["portpublicof"].InnerText = xnbos.SelectSingleNode("./report.service.publicprintport").InnerText;
					}
					newsol.SelectSingleNode("/solution").AppendChild(nodeRpt);
				}
				{
					// An empty printserver is always appended after the listed ones, so two REPORT
					// modules give three printserver nodes.
					XmlNode nodeRpt = newsol.ImportNode(xrpt.DocumentElement,true);
					newsol.SelectSingleNode("/solution").AppendChild(nodeRpt);	
				}
				//Liste des serveurs documentum
				XmlNodeList xnmoddoc = xsol.SelectNodes("/solution/module[@family='DOC']");
				XmlDocument xdoc = new XmlDocument();
				xdoc.LoadXml("<doc id=\"\" url=\"\" urlpublic=\"\"  selected=\"no\" />");
				// One doc node per DOC module; the clientwebaccessurl children are read after the
				// accesspath children, so when both exist the former wins for url and urlpublic.
				foreach (XmlNode xnbos in xnmoddoc)
				{	 
					XmlNode nodeDoc = newsol.ImportNode(xdoc.DocumentElement,true);
					nodeDoc.Attributes["id"].InnerText = xnbos.Attributes["name"].InnerText;
					if (xnbos.SelectSingleNode("./doc.files.accesspath")!=null)
					{
						nodeDoc.Attributes["url"].InnerText = xnbos.SelectSingleNode("./doc.files.accesspath").InnerText;
					}
					if (xnbos.SelectSingleNode("./doc.files.accesspathpublic")!=null)
					{
						nodeDoc.Attributes["urlpublic"].InnerText = xnbos.SelectSingleNode("./doc.files.accesspathpublic").InnerText;
					}
					if (xnbos.SelectSingleNode("./doc.files.clientwebaccessurl")!=null)
					{
						nodeDoc.Attributes["url"].InnerText = xnbos.SelectSingleNode("./doc.files.clientwebaccessurl").InnerText;
					}
					if (xnbos.SelectSingleNode("./doc.files.clientwebaccessurlpublic")!=null)
					{
						nodeDoc.Attributes["urlpublic"].InnerText = xnbos.SelectSingleNode("./doc.files.clientwebaccessurlpublic").InnerText;
					}

					newsol.SelectSingleNode("/solution").AppendChild(nodeDoc);
				}
				{
					// As for print servers, an empty doc node is always appended after the listed
					// ones.
					XmlNode nodeDoc = newsol.ImportNode(xdoc.DocumentElement,true);
					newsol.SelectSingleNode("/solution").AppendChild(nodeDoc);	
				}

				//Créer http depuis xweb
				XmlNode xnmodweb = xsol.SelectSingleNode("/solution/module[@family='APPLICATION']");
				// filepath is the application path plus X3_PUB joined with the application
				// platform's separator: path /app on UNIX gives /app/X3_PUB, ignoring case in the
				// platform test.
				if (String.Compare(xnmodweb.SelectSingleNode("./component.application.platform").InnerText,"UNIX" ,true) ==0)
				{
					newsol.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText = xnmodweb.SelectSingleNode("./component.application.path").InnerText + "/X3_PUB";
				}
				else
				{
					newsol.SelectSingleNode("/solution/http").Attributes["filepath"].InnerText = xnmodweb.SelectSingleNode("./component.application.path").InnerText + "\\X3_PUB";
				}
				newsol.SelectSingleNode("/solution/http").Attributes["hostname"].InnerText = xnmodweb.SelectSingleNode("./component.application.servername").InnerText;
				// hostnamepublic, networkpath and portpublicof are set only when the uncx3pubpath
				// child exists; hostname, httpalias and portnum are always required and throw when
				// missing.
				if (xnmodweb.SelectSingleNode("./application.http.uncx3pubpath")!=null)
				{
					newsol.SelectSingleNode("/solution/http").Attributes["hostnamepublic"].InnerText = xnmodweb.SelectSingleNode("./application.http.hostnamepublic").InnerText;
				}
				newsol.SelectSingleNode("/solution/http").Attributes["httpalias"].InnerText = xnmodweb.SelectSingleNode("./application.http.alias").InnerText;

				if (xnmodweb.SelectSingleNode("./application.http.uncx3pubpath")!=null)
				{
					newsol.SelectSingleNode("/solution/http").Attributes["networkpath"].InnerText = xnmodweb.SelectSingleNode("./application.http.uncx3pubpath").InnerText;
				}
				newsol.SelectSingleNode("/solution/http").Attributes["portnum"].InnerText = xnmodweb.SelectSingleNode("./application.http.port").InnerText;
				if (xnmodweb.SelectSingleNode("./application.http.uncx3pubpath")!=null)
				{
					newsol.SelectSingleNode("/solution/http").Attributes["portpublicof"].InnerText = xnmodweb.SelectSingleNode("./application.http.portpublic").InnerText;
				}


			}
			catch (Exception e)
			{
				// Every exception above, including a missing XML child or a failed load, ends here
				// with a generic error and null.
				_moduleWebScopePane.Console.FastDialog.closeAlert();
				MessageBox.Show(this._textHelper.getText("errUnknow") + "\r\n"+ e.Message, this._textHelper.getText("titPubSol"), MessageBoxButtons.OK, MessageBoxIcon.Error); 
				return null;
			}

			// Reached only on success; the wait alert opened after chargeServeur is closed before
			// the new document is returned.
			_moduleWebScopePane.Console.FastDialog.closeAlert();
			return newsol;
		}
		#endregion
	}
}
