/*
 * Manages a console module for Java servers: moduleLoad reads the module's config, texts, trace
 * helper and icon, then moduleInit builds the scope pane and its controller and loads server
 * definitions from an XML file in the configuration home. moduleLoad must run before moduleInit,
 * because moduleInit traces through the helper that moduleLoad sets. loadJavaServers splits the
 * file into one XmlDocument per server in a SortedList, which getJavaServerList hands out as the
 * same instance. saveJavaServers rewrites the file from that list, so changes made through it are
 * what gets saved.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Modules;

namespace BeldeLix.Console.JavaServer
{
	public class ModuleJavaServer : CModule
	{
		public const string CST_HELP_FILE="ADX_Help_Install.chm";
		public const string CST_MODULE_ICON_NAME="serverjava32.ico";
		public const string CST_JAVASERVER_FILENAME="serverjavas.xml";

		#region Module related
		
		private IText _consoleTextHelper;
		private ITrace _consoleTraceHelper;

		private JavaServerScopePane _javaserverScopePane; 
		private JavaServerCtrl _javaserverCtrl;

		/// <summary>
		/// Computed once per instance by joining the configuration home, the platform separator and
		/// the file name.
		/// </summary>
		public readonly string CST_JAVASERVER_FILE = Config.CONFIGHOME + Config.PLATFORMSEP + CST_JAVASERVER_FILENAME;

		private XmlDocument _xmlJavaServers=new XmlDocument();
		/// <summary>
		/// Keys are the servers' name attributes and values are standalone XmlDocuments with one
		/// javaserver element each; enumeration follows key order.
		/// </summary>
		private SortedList _lstJavaServers=new SortedList();

		public ModuleJavaServer()
		{
			ModuleName="JavaServer"; 
			// Default text only; moduleLoad replaces it with the resource text keyed by lblModule
			// plus the module name.
			ModuleText="Serveurs Java";
			Position=60;
		}

		public override string ModuleName
		{
			get
			{
				return _moduleName;
			}
			set
			{
				_moduleName=value;
			}
		}

		public override string ModuleText
		{
			get
			{
				return _moduleText;
			}
			set
			{
				_moduleText=value;
			}
		}
       
		public override Icon ModuleIcon
		{
			get
			{
				return _moduleIcon;
			}
			set
			{
				_moduleIcon=value;
			}
		}

		public override bool moduleLoad()
		{
			_moduleConfig=Config.getConfig(_moduleName);

			_consoleTextHelper=RessourceHelper.getText(_moduleConfig);
			ModuleText=_consoleTextHelper.getText("lblModule"+ModuleName);

			_consoleTraceHelper=_moduleConfig.MODULETRACE;

			// When the module icon is missing, unknow32.ico is used instead, and that fallback is
			// not checked for null.
			Icon icon=(Icon)RessourceHelper.getResource(ResourceTypes.ICON,CST_MODULE_ICON_NAME,_moduleConfig);
			if(icon!=null)
			{
				ModuleIcon=icon;
				_consoleTraceHelper.info(String.Format("Module {0} icon loaded",ModuleName));
			}
			else
			{
				_consoleTraceHelper.error(String.Format("Module {0} icon not found, using defaults",ModuleName));
				ModuleIcon=(Icon)RessourceHelper.getResource(ResourceTypes.ICON,"unknow32.ico",_moduleConfig);
			}
			return true;
		}
		
		public override bool moduleInit(IConsole pConsole)
		{
			bool retour=true;
			_consoleTraceHelper.info(String.Format("Begin module {0} initialization",ModuleName));

			if (!base.moduleInit(pConsole))
			{
				_consoleTraceHelper.fatal(String.Format("Module {0} initialization has failed !",ModuleName));
				return false;
			}

			// Pane and controller hold references to each other, so both are wired up before
			// loadJavaServers and createElements run.
			_javaserverScopePane=new JavaServerScopePane(_moduleConfig);
			_javaserverScopePane.Module=this;
			_javaserverScopePane.Console=_Console;
			_moduleScopePane=_javaserverScopePane;

			_javaserverCtrl=new JavaServerCtrl(this, _javaserverScopePane, _moduleConfig);
			_javaserverScopePane.JavaServerCtrl=_javaserverCtrl;

			loadJavaServers();

			_javaserverScopePane.createElements();

			// A value of false or off, in any letter case, makes init return false even though the
			// pane has already been built; any other value leaves it true.
			string moduleEnabledString=_moduleConfig.getValue(_moduleConfig.getModuleParameter(JavaServerCST.CST_MODULE_JAVASERVER_ENABLED_KEY));
			if(String.Compare(moduleEnabledString,"false",true)==0 || String.Compare(moduleEnabledString,"off",true)==0)
			{
				retour=false;
			}
			
			_consoleTraceHelper.info(String.Format("Module {0} initialization ending with success",ModuleName));
			return retour;
		}

		public void loadJavaServers()
		{
			if(File.Exists(CST_JAVASERVER_FILE))
			{
				try
				{
					// With a null resolver, loading does not fetch external DTDs or entities.
					_xmlJavaServers.XmlResolver=null;
					_xmlJavaServers.Load(CST_JAVASERVER_FILE);

					XmlNodeList lstJavaservers=_xmlJavaServers.SelectNodes("/javaservers/javaserver");
					// The list is cleared only after the file has parsed, so a file that fails to
					// load leaves the previous list intact.
					_lstJavaServers.Clear();
			
					XmlDocument singleJavaServer;
					foreach(XmlNode node in lstJavaservers)
					{
						// Only the first module child is removed, and it is removed before the
						// node is copied.
						if(node.SelectSingleNode("./module") !=null)
							node.RemoveChild(node.SelectSingleNode("./module"));

						singleJavaServer=new XmlDocument();
						singleJavaServer.LoadXml(node.OuterXml);

						// When a name repeats, the first entry is kept and later ones are reported
						// and dropped; a node without a name attribute throws into the catch, and
						// entries added before it stay in the list.
						if(_lstJavaServers.ContainsKey(node.Attributes["name"].InnerText))
							System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_JAVASERVER_FILE +"\r\n"+
								_consoleTextHelper.getText("errDuplicatKey") + " - "+ node.Attributes["name"].InnerText,
								_consoleTextHelper.getText("msgloadJavaServers"),
								MessageBoxButtons.OK,MessageBoxIcon.Error);
						else
							_lstJavaServers.Add(node.Attributes["name"].InnerText,singleJavaServer);
					}
				}
				catch (Exception ex)
				{
					_consoleTraceHelper.error(String.Format("Loading of javaserver file {0} failed !",CST_JAVASERVER_FILE));
					_consoleTraceHelper.error(ex);
					System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_JAVASERVER_FILE +"\r\n"+ex.Message,
						_consoleTextHelper.getText("msgloadJavaServers"),
						MessageBoxButtons.OK,MessageBoxIcon.Error);
				}
			}
		}
	
		public SortedList getJavaServerList()
		{
			return _lstJavaServers;
		}

		#endregion

		#region xml sahring

		public bool saveJavaServers()
		{
			bool retour=true;

			try
			{
				XmlDocument document=new XmlDocument();
				document.LoadXml("<javaservers/>");

				XmlNode node;
				foreach(XmlDocument singleJavaServer in _lstJavaServers.Values)
				{
					// The deep import copies each stored server, so removing the module and
					// version children below changes only the written file, not the in-memory
					// list.
					node=document.ImportNode(singleJavaServer.DocumentElement,true);
					document.DocumentElement.AppendChild(node);
					
					if(node.SelectSingleNode("./module") != null)
						node.RemoveChild(node.SelectSingleNode("./module"));

					if(node.SelectSingleNode("./version") != null)
						node.RemoveChild(node.SelectSingleNode("./version"));
				}

				// Writes indented UTF-8 to a .tmp file beside the target, with the XML declaration
				// marked standalone.
				XmlTextWriter xmlwriter=new XmlTextWriter(CST_JAVASERVER_FILE+".tmp",System.Text.Encoding.UTF8);
				xmlwriter.Formatting = Formatting.Indented;
				xmlwriter.WriteStartDocument(true);
				document.WriteContentTo(xmlwriter);
				xmlwriter.Close();
				// The old file is only replaced once the new one has been written in full; any
				// failure is reported only as false.
				if(File.Exists(CST_JAVASERVER_FILE))
					File.Delete(CST_JAVASERVER_FILE);
				File.Move(CST_JAVASERVER_FILE+".tmp",CST_JAVASERVER_FILE);

			}
			catch(Exception)
			{
				retour=false;
			}

			return retour;
		}
		#endregion

		#region Unload management
		public override bool moduleUnload()
		{
			// The scope pane is unloaded before the base class unload runs.
			_javaserverScopePane.scopePaneUnload();
			return base.moduleUnload();
		}
		#endregion

	}
}
