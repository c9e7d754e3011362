using System;
using System.IO;
using System.Collections;
using System.Threading;
using System.Xml;

using com.adonix.tracecli;
using com.adonix.x3.comm.util;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Comm.Client;


namespace BeldeLix.Console.Comm
{

	/// <summary> provider of ADXD servers </summary>
	public class ServeurProvider:IReloadable
	{
		#region constantes
		/// <summary> CST_ADXACCOUNTS_FILENAME : Fichier de sauvegarde des serveurs </summary>
		private const String CST_ADXACCOUNTS_FILENAME = "adxaccounts.xml";
		//filename for global or module adxaccounts file
		private const String CST_MODULE_ADXACCOUNTS_FILENAME = "config.{0}.adxd.file";
		/// <summary> ancien fichier </summary>
		private const String CST_OLDADXADMIN_FILENAME = "adxadmin.xml";
		private const String CST_OLDADXACCOUNTS_FILENAME = "accounts.xml";
		
		/// <summary> racine </summary>
		private const String CST_PREFIX_NODE = "accounts";
		/// <summary> racine adxd </summary>
		private const String CST_ADXD_NODE = "adxd";
		/// <summary> serveur </summary>
		private const String CST_SERVEUR_NODE = "server";
		/// <summary> port adxadmin </summary>
		private const String CST_PORT_NODE = "port";
		/// <summary> User </summary>
		private const String CST_USER_NODE = "user";
		/// <summary> crypt pwd </summary>
		private const String CST_PASSWD_NODE = "passwd";
		#endregion
		#region attributes
		/// <summary> table des ServerName/Serveur </summary>
		private static SortedList _tblServer = new SortedList();
		/// <summary> Console de la plate-forme </summary>
		public static IConsole Console;
		private static object lockobj = new object();
		#endregion attributes

		#region Static Methods

		#region File Methods
		/// <summary> initialise l'objet </summary>
		/// <param name="pConsole">console de la platesforme</param>
		public static void init(IConsole pConsole)
		{
			// The console is stored before anything else because importOldAdxadminFormat shows its
			// alert dialog through this static field.
			Console = pConsole;

			//stopping sequence cleaner
			CSequenceCleaner sc = CSequenceCleaner.getSequenceCleaner(); 
			// The sequence cleaner is fetched, given half a second, then ended; this call always
			// blocks for at least 500 ms.
			Thread.Sleep(500);
			sc.end();

			Config rConfig = Config.getConfig();

			//remonte la config au niveau défaut si besoin			
			String strHome = Config.DEFAULTCONFIGHOME;			
			// The first check looks in the default config home, not the current config home.
			String fileAdxAccounts = strHome + Config.PLATFORMSEP + CST_ADXACCOUNTS_FILENAME;
			
			if (Config.GDEBUG) rConfig.MODULETRACE.debug("ServerProvider inits");			
			if (!System.IO.File.Exists(fileAdxAccounts))
			{
				if (Config.GDEBUG) rConfig.MODULETRACE.debug("Global "+fileAdxAccounts+" file doesn't exists, creating ...");
				// The old formats are imported only when the default-home accounts file is
				// missing, and the result is written only when the current config home also has no
				// file; otherwise the imported table is dropped.
				Hashtable tbl = importOldAdxadminFormat(); //we have to verify if there is another adxadmin/accounts version
				strHome = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Resources.Configuration.ConfigCST.CST_CONFIG_HOME_KEY));				
				fileAdxAccounts = strHome + Config.PLATFORMSEP  + CST_ADXACCOUNTS_FILENAME;
				//on vérifie toujours s'il n'y aurait pas un fichier résiduel d'une config antérieur

				if (!System.IO.File.Exists(fileAdxAccounts)) 
				{
					saveFile(fileAdxAccounts, tbl, rConfig);

					// The import goes to disk only; the in-memory table in _tblServer is not
					// touched here.
					return;
				}
			}
			else
			{
				if (Config.GDEBUG) rConfig.MODULETRACE.debug("Global "+fileAdxAccounts+" file exists");
			}
		}

		/// <summary> sauvegarde le contexte </summary>
		/// <param name="pConfig">Config for config to be saved</param>
		public static bool saveFile(Config pConfig)
		{		
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Save default adxaccount file ... ");

			// Every public save and load resolves the current config through Config.getConfig and
			// uses it for the path and table; pConfig is used only for tracing.
			Config rConfig = Config.getConfig();
			// init makes sure a table exists for the current config name, so the cast below finds
			// one unless init failed.
			init(rConfig);

			// appelle la méthode qui sauve la collection dans le fichier
			String strToolPath = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Resources.Configuration.ConfigCST.CST_CONFIG_HOME_KEY));			
			String fileAdxAccounts = strToolPath + Config.PLATFORMSEP  + CST_ADXACCOUNTS_FILENAME;

			// This local shadows the static field of the same name; the static one is reached
			// through the class name.
			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			return saveFile(fileAdxAccounts, _tblServer, rConfig);
		}	

		/// <summary> sauvegarde le contexte </summary>
		/// <param name="pstrFile">file to save></param>
		/// <param name="pConfig">Config for config to be saved</param>
		public static bool saveFile(String pstrFile, Config pConfig)
		{		
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Save default adxaccount list to file "+pstrFile+" ... ");

			Config rConfig = Config.getConfig();
			init(rConfig);

			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			// appelle la méthode qui sauve la collection dans le fichier
			return saveFile(pstrFile, _tblServer, rConfig);
		}	

		/// <summary> save a default ADXAccounts file with this list </summary>
		/// <param name="ptblAccounts">Hashset containing Serveurs</param>
		/// <param name="pConfig">Config for the default filename to be resolve</param>
		public static bool saveFile(Hashtable ptblAccounts, Config pConfig)
		{							
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Save adxaccount list to default file ... ");

			Config rConfig = Config.getConfig();
			init(rConfig);

			// appelle la méthode qui sauve la collection dans le fichier
			String strToolPath = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Resources.Configuration.ConfigCST.CST_CONFIG_HOME_KEY));			
			String fileAdxAccounts = strToolPath + Config.PLATFORMSEP + CST_ADXACCOUNTS_FILENAME;

			return saveFile(fileAdxAccounts, ptblAccounts, rConfig);
		}	

		/// <summary> sauvegarde le contexte </summary>
		/// <param name="pstrFile">file to save</param>
		/// <param name="ptblAccounts">accounts to save</param>
		/// <param name="pConfig">Config for debugging to be saved</param>
		private static bool saveFile(String pstrFile, Hashtable ptblAccounts, Config pConfig)
		{		
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Save adxaccount list to file "+pstrFile+" ... ");

			Config rConfig = Config.getConfig();

			Boolean bRet = true;

			XmlDocument oXmlDoc = new XmlDocument();
			oXmlDoc.AppendChild(oXmlDoc.CreateElement(CST_PREFIX_NODE));

			ICollection codeCol = ptblAccounts.Keys;
			foreach (String key in codeCol)
			{
				Serveur srv = (Serveur) ptblAccounts[key];    
				
				// table des conversions : Nom du server / port
				System.Xml.XmlNode oXmlNodeServer = oXmlDoc.CreateElement(CST_SERVEUR_NODE);
				// The passwd element holds whatever getPwd returns, written as is.
				oXmlNodeServer.InnerText = srv.getHostName();
				
				System.Xml.XmlNode oXmlNodePort = oXmlDoc.CreateElement(CST_PORT_NODE);
				oXmlNodePort.InnerText = srv.getPort();
				
				System.Xml.XmlNode oXmlNodeUser = oXmlDoc.CreateElement(CST_USER_NODE);
				oXmlNodeUser.InnerText = srv.getUser();
				
				System.Xml.XmlNode oXmlNodePwd = oXmlDoc.CreateElement(CST_PASSWD_NODE);
				oXmlNodePwd.InnerText = srv.getPwd();

				// champ racine
				System.Xml.XmlNode oXmlNodeAdxd = oXmlDoc.CreateElement(CST_ADXD_NODE);
				oXmlNodeAdxd.AppendChild(oXmlNodeServer);
				oXmlNodeAdxd.AppendChild(oXmlNodePort);
				oXmlNodeAdxd.AppendChild(oXmlNodeUser);
				oXmlNodeAdxd.AppendChild(oXmlNodePwd);

				oXmlDoc.DocumentElement.AppendChild(oXmlNodeAdxd);
			}
			
			try
			{
				oXmlDoc.Save(pstrFile);
			}
			catch (System.Exception excpt)
			{				
				pConfig.MODULETRACE.error("Could not Save "+pstrFile+" accounts file in config "+rConfig.CONFIGNAME);
				pConfig.MODULETRACE.error(excpt);
				bRet = false;
			}

			return bRet;
		}	

		/// <summary> Charge le contexte </summary>
        /// <param name="pConfig"> pConfig </param>
		public static Boolean loadFile(Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Load default adxaccount list from default file ... ");

			Config rConfig = Config.getConfig();
			init(rConfig);

			// appelle la méthode qui charge la collection depuis le fichier
			String strToolPath = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Resources.Configuration.ConfigCST.CST_CONFIG_HOME_KEY));			
			String strFileName = strToolPath + Config.PLATFORMSEP + CST_ADXACCOUNTS_FILENAME;

			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			// appelle la méthode qui charge la collection depuis le fichier
			return loadFile(strFileName, _tblServer, rConfig);
		}	


		/// <summary> Charge accounts for an account </summary>
		/// <param name="pstrFile">File for accounts</param>
        /// <param name="pConfig"> pConfig </param>
		public static Boolean loadFile(String pstrFile, Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Load default adxaccount list from file "+pstrFile+" ... ");

			Config rConfig = Config.getConfig();
			init(rConfig);

			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			// appelle la méthode qui charge la collection depuis le fichier
			return loadFile(pstrFile, _tblServer, rConfig);
		}	

		/// <summary> load a default ADXAccounts file </summary>
		/// <param name="pstrFile">File to load</param>
		/// <param name="ptblAccounts">Hashtable receiving Serveurs from file</param>
		/// <param name="pConfig">Config for the default filename to be resolve</param>
		private static Boolean loadFile(String pstrFile, Hashtable ptblAccounts, Config pConfig)
		{		
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Load adxaccount list from file "+pstrFile+" ... ");

			Config rConfig = Config.getConfig();

			Boolean bRet = true;

			Hashtable loadTbl = new Hashtable();

			if (System.IO.File.Exists(pstrFile))
			{
				if (Config.GDEBUG) pConfig.MODULETRACE.debug("Loading "+pstrFile+" accounts file");

				XmlDocument oXmlDoc = new XmlDocument();
				// With no resolver the loader fetches no external DTD or entity.
				oXmlDoc.XmlResolver = null;
            
				try
				{
					oXmlDoc.Load(pstrFile);    

					// lecture des champs de la config	
					System.Xml.XmlNodeList oXmlDocServerNodeList = oXmlDoc.SelectNodes("/"+CST_PREFIX_NODE+"/"+CST_ADXD_NODE);
					foreach(System.Xml.XmlNode oXmlServerNode in oXmlDocServerNodeList)
					{
						// Host names are turned into full names before they are used as keys,
						// matching the keys used by setServeur and getServeur.
						String strServerName = Serveur.getFullHostName(oXmlServerNode.SelectSingleNode("./"+CST_SERVEUR_NODE).InnerText, rConfig);
						// A missing port, user or passwd element gives a null node and throws,
						// which fails the whole file.
						String strPort = oXmlServerNode.SelectSingleNode("./"+CST_PORT_NODE).InnerText;
						String strUser = oXmlServerNode.SelectSingleNode("./"+CST_USER_NODE).InnerText;
						String strPwd = oXmlServerNode.SelectSingleNode("./"+CST_PASSWD_NODE).InnerText;

						// The first entry for a host wins; later duplicates are only traced.
						if (!loadTbl.ContainsKey(strServerName))
							loadTbl.Add(strServerName, new Serveur(strServerName, strPort, strUser, strPwd, rConfig));
						else
							pConfig.MODULETRACE.warning("Duplicate key "+strServerName+" in file "+pstrFile);	//not verbose for Console.alert 
					}				
				}
				catch (System.Exception excpt)
				{								
					pConfig.MODULETRACE.error("File "+pstrFile+" cannot be loaded");
					pConfig.MODULETRACE.error(excpt);
					bRet = false;
				}
			}
			else
			{
				pConfig.MODULETRACE.debug(pstrFile+" accounts file doesn't exists");
				bRet = false;
			}

			// Merging adds only hosts not yet in memory, so entries already loaded or set are
			// never overwritten by the file.
			if (bRet) //loading from config in memory if not still loaded
			{
				ICollection codeCol = loadTbl.Keys;
				foreach (String strServerName in codeCol)
				{			
					if (!ptblAccounts.ContainsKey(strServerName))
						ptblAccounts.Add(strServerName, loadTbl[strServerName]);				
				}
			}
			
			return bRet;
		}	

		#endregion FileMethods

		/// <summary> init the provider for default config file</summary>
		/// <param name="pConfig">configuration</param>
		public static void init(Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Init for config "+pConfig.CONFIGNAME+" ... ");
		
			Config rConfig = Config.getConfig();
			
			init(false, rConfig);
		}

		/// <summary> init the provider for this config and all others </summary>
		/// <param name="pbAllConfig">all config</param>
		/// <param name="pConfig">configuration</param>
		public static void init(Boolean pbAllConfig, Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Init for config "+pConfig.CONFIGNAME+" with AllConfig parameter to "+pbAllConfig+" ... ");

			Config rConfig = Config.getConfig();
		
			// Creating a table for each config is done under one lock, so two threads cannot both
			// add the same config name.
			lock(lockobj)
			{
				// With pbAllConfig every config's table is dropped, so the next use of any config
				// reads its file again.
				if (pbAllConfig)
					_tblServer.Clear();


				if (_tblServer[rConfig.CONFIGNAME]==null)	//testing if the hashtable exists - fisrt run of server provider
				{
					pConfig.MODULETRACE.debug("Init ServerProvider for "+rConfig.CONFIGNAME);

					//loading in memory from default file
					String strToolPath = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Resources.Configuration.ConfigCST.CST_CONFIG_HOME_KEY));			
					String strFileName = strToolPath + Config.PLATFORMSEP + CST_ADXACCOUNTS_FILENAME;

					Hashtable tblServerInMem = new Hashtable();
					if (System.IO.File.Exists(strFileName))				
						loadFile(strFileName, tblServerInMem, rConfig);	
					else
					{
						// With no file in the current home, the default-home file is read and
						// copied to the current home, so later inits take the branch above.
						pConfig.MODULETRACE.debug("File "+strFileName+" doesn't exist");
                        // Initializing a default account configuration in current home config
                        String strHome = Config.DEFAULTCONFIGHOME;
                        String strDefaultFileName = strHome + Config.PLATFORMSEP + CST_ADXACCOUNTS_FILENAME;

                        loadFile(strDefaultFileName, tblServerInMem, rConfig);

                        saveFile(strFileName, tblServerInMem, rConfig);
					}
                    // The table is added even when loading failed, so a broken file leaves an
                    // empty list for this config until all configs are reset.
                    _tblServer.Add(rConfig.CONFIGNAME, tblServerInMem);
                }
			}
		}

		/// <summary> add or update a server to the provider</summary>
		/// <param name="pServeur">The serveur to insert or update</param>
		/// <param name="pConfig">Config values for host key</param>
		public static void setServeur(Serveur pServeur, Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Setting server "+pServeur.getHostName()+" for config "+pConfig.CONFIGNAME+" ... ");
			
			Config rConfig = Config.getConfig();
						
			// setServeur with only a config resets all configs before adding the server.
			setServeur(pServeur, rConfig, true);
		}

		/// <summary> add or update a server to the provider</summary>
		/// <param name="pServeur">The serveur to insert or update</param>
		/// <param name="pConfig">Config values for host key</param>
		/// <param name="pbAllConfig">should all config list be save</param>
		public static void setServeur(Serveur pServeur, Config pConfig, Boolean pbAllConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Setting server "+pServeur.getHostName()+" for config "+pConfig.CONFIGNAME+" with AllConfig parameter to "+pbAllConfig+" ... ");
			
			Config rConfig = Config.getConfig();

			//init d'abord		
			init(pbAllConfig, rConfig);		

			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			//Fixer le Name completement Qualifie
			String srvHostName = Serveur.getFullHostName(pServeur.getHostName(), rConfig);
			// The caller's object is changed in place to carry the full host name and is stored by
			// reference.
			pServeur.setHostName(srvHostName);

			if (_tblServer.ContainsKey(srvHostName))
				_tblServer[srvHostName] = pServeur;
			else
				_tblServer.Add(srvHostName, pServeur);
							
			// Every set saves the whole current list to disk right away.
			saveFile(rConfig);			
		}

		/// <summary>Retourne le serveur</summary>
        /// <param name="pstrServeur"> pstrServeur </param>
        /// <param name="pConfig"> pConfig </param>
		/// <returns>Serveur trouvé</returns>
		public static Serveur getServeur(String pstrServeur, Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Getting server "+pstrServeur+" for config "+pConfig.CONFIGNAME+" ... ");

			Config rConfig = Config.getConfig();

			init(rConfig);
			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];

			String strServer = Serveur.getFullHostName(pstrServeur, rConfig);
			if (_tblServer.ContainsKey(strServer))
			{
				Serveur srv = (Serveur) _tblServer[strServer];
				// A copy is returned, so changes made by the caller do not reach the cached entry.
				Serveur srvValue = new Serveur(srv.getHostName(), srv.getPort(), srv.getUser(), srv.getPwd(), rConfig);
				//return by value
				return srvValue;
			}
			else //renvoyer un nouveau serveur pour eviter les pbs de datasource qui à chaque appel est csoonn en local
			{
				pConfig.MODULETRACE.debug("Config "+pConfig.CONFIGNAME+" does not contain server "+pstrServeur+" ... ");

				// User and port come from the caller's config, then the current config, then
				// CommCST defaults; the new server has an empty password and is not cached.
				String strUser = pConfig.getValue(pConfig.getModuleParameter(BeldeLix.Console.Comm.CommCST.CST_MODULE_ADXD_USER));			
				if (strUser==null)				
				{
					strUser = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Comm.CommCST.CST_MODULE_ADXD_USER));			
					if (strUser==null)
						strUser = CommCST.CST_DEFAULT_ADXD_USER;
				}

				String strPort = pConfig.getValue(pConfig.getModuleParameter(BeldeLix.Console.Comm.CommCST.CST_MODULE_ADXD_PORT));			
				if (strPort==null)					
				{
					strPort = (String) rConfig.getValue(rConfig.getModuleParameter(BeldeLix.Console.Comm.CommCST.CST_MODULE_ADXD_PORT));			
					if (strPort==null)
						strPort = CommCST.CST_DEFAULT_ADXD_PORT;
				}

				Serveur srv = new Serveur(strServer, strPort, strUser, "", rConfig);

				return srv;
			}
		}

		/// <summary>Retourne la liste des serveurs gérés par le provider </summary>
        /// <param name="pConfig"> pConfig </param>
		/// <returns>liste des noms de serveur</returns>
		public static ICollection getCachedServerNameList(Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Getting all Cached Sever Name List ...");

			Config rConfig = Config.getConfig();

			init(rConfig);

			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];
			// The returned Keys collection is live: later set or reload calls change it.
			return _tblServer.Keys;
		}		

		#region  IReloable
		/// <summary>
		/// Reload from file
		/// </summary>
		/// <returns>result is success</returns>
		public Boolean reload()
		{
			// Both IReloadable members return false; reloading is done through reloadAdxAccounts.
			return false;
		}

		/// <summary>
		/// Reload , if it has changed
		/// </summary>
		public Boolean hasChanged()
		{
			return false;
		}
		#endregion IReloable

		/// <summary> reinit the provider for default config file</summary>
        /// <param name="pConfig"> pConfig </param>
		public static Boolean reloadAdxAccounts(Config pConfig)
		{
			if (Config.GDEBUG) pConfig.MODULETRACE.debug("Reload all Adxaccount lists ...");
		
			Config rConfig = Config.getConfig();

			init(rConfig);
			Hashtable _tblServer = (Hashtable) ServeurProvider._tblServer[rConfig.CONFIGNAME];			
			// The table is cleared before reading, so a failed load leaves the config with no
			// servers and returns false.
			_tblServer.Clear();						
			return loadFile(rConfig);
		}

		#region Obsolete Methods
		/// <summary> Import pre 8.0.3 adxadmin/accounts format</summary>
		private static Hashtable importOldAdxadminFormat()	
		{	
			Config rConfig = Config.getConfig();

			if (Config.GDEBUG) rConfig.MODULETRACE.debug("Import Old Adxaccount files ...");

			IText rText = RessourceHelper.getText(rConfig);

			// Old files are read only from the default config home.
			String strToolPath = Config.DEFAULTCONFIGHOME;
			String fileAdxAdmin = strToolPath + Config.PLATFORMSEP + CST_OLDADXADMIN_FILENAME;
			String fileAccounts = strToolPath + Config.PLATFORMSEP + CST_OLDADXACCOUNTS_FILENAME;

			Hashtable loadTbl = new Hashtable();

			XmlDocument oXmlDocAdxAdmin = null;
			XmlDocument oXmlDocAccounts = null;
			//load document
			try
			{									
				if (System.IO.File.Exists(fileAdxAdmin))
				{
					rConfig.MODULETRACE.debug("Old "+fileAdxAdmin+" file format exists, loading");
					oXmlDocAdxAdmin = new XmlDocument();
					oXmlDocAdxAdmin.XmlResolver = null;
					oXmlDocAdxAdmin.Load(fileAdxAdmin);    										
				}
				if (System.IO.File.Exists(fileAccounts))
				{
					rConfig.MODULETRACE.debug("Old "+fileAccounts+" file format exists, loading");
					oXmlDocAccounts = new XmlDocument();
					oXmlDocAccounts.XmlResolver = null;
					oXmlDocAccounts.Load(fileAccounts);
				}
			}
			catch (System.Exception excpt)
			{								
				rConfig.MODULETRACE.error("Old adxadmin or accounts file cannot be loaded");
				rConfig.MODULETRACE.error(excpt);				
			}

			// Import runs only when the adxadmin file loaded; accounts alone imports nothing.
			if (oXmlDocAdxAdmin != null ) //only adxadmin in this version
			{
				Console.FastDialog.alert(IConsoleAlertIcon.Info, rText.getText("msgOldAdxAccountImport"));
				try
				{											
					// lecture des champs de la config	
					System.Xml.XmlNodeList oXmlDocServerNodeList = oXmlDocAdxAdmin.SelectNodes("/adxadmin/adxd");
					foreach(System.Xml.XmlNode oXmlServerNode in oXmlDocServerNodeList)
					{
						// Entries without a server attribute are skipped, and the first entry for
						// a full host name wins.
						if (oXmlServerNode.Attributes[CST_SERVEUR_NODE]!=null)
						{
							String strServerName = oXmlServerNode.Attributes[CST_SERVEUR_NODE].InnerText;									
							String fullServerName = Serveur.getFullHostName(strServerName, rConfig);

							if (!loadTbl.ContainsKey(fullServerName))
							{
								String strPort = oXmlServerNode.SelectSingleNode("./adminport").InnerText;
						
								String strUser = "";
								String strPwd = "";
								if (oXmlDocAccounts!=null)
								{
									// add 27/04/2007 to support old adxadmin file in accounts format : test on full or partial hostname for search in old accounts format 								
									XmlNode oXmlNodeAccount = oXmlDocAccounts.SelectSingleNode(String.Format("/accounts/account[@server='{0}' or @server='{1}']", fullServerName, strServerName));									
									if (oXmlNodeAccount!= null)
									{
										if (oXmlNodeAccount.SelectSingleNode("./username") != null)
										{
											strUser = oXmlNodeAccount.SelectSingleNode("./username").InnerText;	
											if (strUser==null) 
												strUser="";
										}														
										if (oXmlNodeAccount.SelectSingleNode("./cryptpwd") != null)
										{
											strPwd = oXmlNodeAccount.SelectSingleNode("./cryptpwd").InnerText;	
											if (strPwd==null) 
												strPwd="";
										}														
									}
								}
								// With no matching account, the server is added with empty user
								// and password.
								loadTbl.Add(fullServerName, new Serveur(fullServerName, strPort, strUser, strPwd, rConfig));
							}
						}
					}				
				}
				catch (System.Exception excpt)
				{								
					rConfig.MODULETRACE.error("Old adxadmin or accounts file cannot be loaded");
					rConfig.MODULETRACE.error(excpt);				
				}			
				finally
				{
					// The alert is closed in finally so it goes away even when parsing throws.
					Console.FastDialog.closeAlert();
				}			
			}				
			return loadTbl;
		}
		#endregion
		#endregion
	}
}
