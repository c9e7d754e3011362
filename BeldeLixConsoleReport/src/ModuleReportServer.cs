using System;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using System.Xml;
using System.IO;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Comm.Client;

namespace BeldeLix.Console.Report
{
	/// <summary>
	/// ModuleReport.
	/// Implements the report information module.
	/// </summary>
	public class ModuleReportServer : CModule
	{
		//----- Module constants -----
		/// <summary>
		/// help chm file name (in ressources path)
		/// </summary>
		public const string CST_HELP_FILE = "ADX_Help_Install.chm"; 

		/// <summary>
		/// Module icon filename
		/// </summary>
		public const string CST_MODULE_ICON_NAME = "report32.ico";
		
		/// <summary>
		/// The report filename
		/// </summary>
		public const string CST_REPORT_FILENAME = "reports.xml";

		/// <summary>
		/// The report path and filname on the disk
		/// </summary>
		public readonly string CST_REPORT_FILE = Config.CONFIGHOME+Config.PLATFORMSEP+CST_REPORT_FILENAME;

		//----- Module global variables -----
		/// <summary>
		/// The text handler
		/// </summary>
		private IText _consoleTextHelper = null;

		/// <summary>
		/// The trace log handler
		/// </summary>
		private ITrace _consoleTraceHelper = null;
		
		private XmlDocument _xmlReports = new XmlDocument();

		private SortedList _lstReports = new SortedList();

		/// <summary>
		/// The toolbar buttons array
		/// </summary>
		private CToolBarButton[] _toolBarButtons;

		private ReportScopePane _reportScopePane = null;

		private ReportCtrl _reportCtrl = null;
		
		#region Module property
		/// <summary>
		/// Module short name (without spaces)
		/// Will be used to retrieved configuration related to this module
		/// </summary>
		public override string ModuleName
		{
			get { return _moduleName; }
			set { _moduleName = value; }
		}

		/// <summary>
		/// Label of the module that will appear in module console
		/// </summary>
		public override string ModuleText
		{
			get { return _moduleText; }
			set { _moduleText = value; }
		}

		public override Icon ModuleIcon
		{
			get { return _moduleIcon; }
			set { _moduleIcon = value; }
		}
		#endregion


		/// <summary>
		/// Module constructor
		/// </summary>
		public ModuleReportServer()
		{
			//Init the module variables
			ModuleName = "Report";
			// This label is replaced in moduleLoad by the text "lblModule" + ModuleName.
			ModuleText = "Serveurs d'éditions";
			Position = 30;
		}


		#region module life cycle
		/// <summary>
		/// Load the module in an uninitialized state
		/// </summary>
		/// <returns>true if module loaded correctly</returns>
		public override bool moduleLoad()
		{
			//Get module configuration and selected language
			_moduleConfig = Config.getConfig(_moduleName);
			_consoleTextHelper = RessourceHelper.getText(_moduleConfig);

			//---- set module text
			ModuleText = _consoleTextHelper.getText("lblModule"+ModuleName);			
			
			//----- Load the module resources -----
			_consoleTraceHelper = _moduleConfig.MODULETRACE;
			Icon resourceIcon = (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, _moduleConfig);
			if (resourceIcon!=null)
			{
				ModuleIcon = resourceIcon;
				_consoleTraceHelper.info(string.Format("Module {0} icon loaded", ModuleName));
			}
			else
			{
				_consoleTraceHelper.error(string.Format("Module {0} icon not found, using defaults", ModuleName));
				// The icon falls back to "unknow32.ico" from the same resource lookup. That result
				// is not checked for null.
				ModuleIcon = (System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);
			}				
			return true;
		}

		
		/// <summary>
		/// Unload the module from memory
		/// and close
		/// </summary>
		/// <returns>true if module closed correctly</returns>
		public override bool moduleUnload()
		{
			// This assumes moduleInit has run. Otherwise the scope pane is still null.
			_reportScopePane.scopePaneUnload();
			return base.moduleUnload ();
		}
		
		public ReportScopePane ReportScopePane
		{
			get { return _reportScopePane; }
		}

		public ReportCtrl ReportCtrl
		{
			get { return _reportCtrl; }
		}
			
		/// <summary>
		/// Initialize the module
		/// </summary>
		/// <returns>true if module started correctly</returns>
		public override bool moduleInit(IConsole pConsole)
		{
			bool ret = true;
			_consoleTraceHelper.info(string.Format("Begin module {0} initialization", ModuleName));
			
			//----- load and check main config -----
			if (! base.moduleInit(pConsole))
			{
				_consoleTraceHelper.fatal(string.Format("Module {0} initialization has failed !", ModuleName));
				return false;
			}
			
			//----- define module scopepane and toolbar -----
			_reportScopePane = new ReportScopePane(_moduleConfig);
			_reportScopePane.Module = this;
			_reportScopePane.Console = _Console;
			_moduleScopePane = _reportScopePane;

			//----- define control tab -----
			_reportCtrl =  new ReportCtrl(this, _reportScopePane, _moduleConfig);
			_reportScopePane.ReportCtrl = _reportCtrl;
		
			//---- Manage import of old reports config
			if ( ! File.Exists(CST_REPORT_FILE))
			{
				importOldReports();
			}

			//---- load reports 
			loadReports();
			_reportScopePane.createElements();
			
			//----- check if module is enabled -----
			string enabled = _moduleConfig.getValue(_moduleConfig.getModuleParameter(ReportCST.CST_MODULE_REPORT_ENABLED_KEY));
			// Only "false" or "off", in any letter case, disable the module. Any other value,
			// including a missing one, leaves it enabled. Disabling happens only after the scope
			// pane and reports are fully set up.
			if (string.Compare(enabled, "false", true)==0 || string.Compare(enabled, "off", true)==0)
			{
				ret = false;
			}
			_consoleTraceHelper.info(string.Format("Module {0} initialization ending with success", ModuleName));
			return ret;
		}
		#endregion

		/// <summary>
		/// Load report description 
		/// </summary>
		public void loadReports()
		{
			if ( File.Exists(CST_REPORT_FILE))
			{
				try
				{
					// Entity resolution is switched off so that loading the file never fetches
					// external DTDs or entities.
					_xmlReports.XmlResolver = null;
					_xmlReports.Load(CST_REPORT_FILE);
					XmlNodeList nodeList = _xmlReports.SelectNodes("/reportservers/reportserver");
					// The list is only cleared after the file has loaded and parsed. A file that
					// fails to parse keeps the previous contents.
					_lstReports.Clear();
					foreach (XmlNode node	in nodeList)
					{
						if (node.SelectSingleNode("./module") != null)
						{
							// Any "module" child is stripped before the node is copied. Each
							// stored report therefore never carries it, and saveReports strips it
							// again on the way out.
							node.RemoveChild(node.SelectSingleNode("./module"));
						} 
						// Each server becomes its own XmlDocument, keyed by its "name" attribute.
						// A node without that attribute throws, which aborts the whole load into
						// the catch below and leaves the reports read so far in the list.
						XmlDocument report = new XmlDocument();
						report.LoadXml(node.OuterXml);
						// When two servers share a name, the first one in file order wins. Each
						// later one is reported in a message box and dropped, so it disappears
						// from the file at the next save.
						if (_lstReports.ContainsKey(node.Attributes["name"].InnerText))
						{
							MessageBox.Show(_consoleTextHelper.getText("errLoadFile")+" - "+CST_REPORT_FILE+"\r\n"+_consoleTextHelper.getText("errDuplicatKey")+" - "+node.Attributes["name"].InnerText, 
									_consoleTextHelper.getText("msgloadReports"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							_lstReports.Add(node.Attributes["name"].InnerText, report);
						}				
					}
				}
				catch(Exception ex)
				{
					_consoleTraceHelper.error(string.Format("Loading of report file {0} failed !", CST_REPORT_FILE));
					_consoleTraceHelper.error(ex);
					MessageBox.Show(_consoleTextHelper.getText("errLoadFile")+" - "+CST_REPORT_FILE+"\r\n"+ex.Message, 
							_consoleTextHelper.getText("msgloadReports"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
		}

		/// <summary>
		/// Retrieve SortedList of XmlDocument;
		/// </summary>
		/// <returns></returns>
		public SortedList getReportServerList()
		{
			return _lstReports;
		}

		/// <summary>
		/// Import old reports config
		/// </summary>
		public void importOldReports()
		{
			string solutionhome = null;
			string[] configsubdirs = Directory.GetDirectories(Config.DEFAULTCONFIGHOME);
			foreach (string configsubdir in configsubdirs)
			{
				DirectoryInfo configsubdirinfo = new DirectoryInfo(configsubdir);
				// Only a subdirectory named "Report_Servers" is used, compared case-insensitively.
				// The first match wins, and without one nothing is imported and no file is
				// written.
				if (string.Compare(configsubdirinfo.Name, "Report_Servers", true)==0)
				{
					solutionhome = configsubdir;
					break;
				}
			}
			if (solutionhome != null)
			{
				try
				{
					_Console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgOldReportsImport"));
					XmlDocument reports = new XmlDocument();
					reports.InnerXml = "<reportservers/>";
					string[] projectsdirs = Directory.GetDirectories(solutionhome);
					foreach (string projectsdir in projectsdirs)
					{
						DirectoryInfo projectInfo = new DirectoryInfo(projectsdir);
						// The expected file is "<project directory>.reportserver.xml". For
						// example, directory "Sales" looks for "Sales.reportserver.xml" with any
						// letter case.
						string projectBasename = projectInfo.Name+".reportserver.xml";
						string projectFileName = null;
						string[] projectdirfiles = Directory.GetFiles(projectsdir);
						foreach (string projectfile in projectdirfiles)
						{
							FileInfo fileInfo = new FileInfo(projectfile);
							if (string.Compare(fileInfo.Name, projectBasename, true) == 0)
							{
								projectBasename = fileInfo.Name;
								projectFileName = projectfile;
								break;
							}
						}
						if (projectFileName != null)
						{
							try
							{
								XmlDocument report = new XmlDocument();
								report.XmlResolver = null;
								report.Load(projectFileName);
								XmlNode reportserver = report.SelectSingleNode("/reportserver");
								if (reportserver != null)
								{
									XmlNode reportserverNode = reports.CreateElement("reportserver");
									//label 
									XmlNode labelNode = reports.CreateElement("label");
									//path
									XmlNode configpathNode = reports.CreateElement("configpath");
									// A missing path, server name, name or family throws here.
									// Only this project is skipped: the catch below traces it and
									// the loop goes on.
									configpathNode.InnerText = reportserver.SelectSingleNode("./component.report.path").InnerText;
									//comment
									XmlNode commentNode = reports.CreateElement("comment");
									//servername
 									XmlNode servernameNode = reports.CreateElement("servername");
 									// The stored server name is expanded through
 									// Serveur.getFullHostName rather than copied as written.
 									servernameNode.InnerText = Serveur.getFullHostName(reportserver.SelectSingleNode("./component.report.servername").InnerText, _moduleConfig);

									XmlAttribute nameAtt = reports.CreateAttribute("name");
									nameAtt.InnerText = reportserver.Attributes["name"].InnerText;
									XmlAttribute typeAtt = reports.CreateAttribute("type");
									typeAtt.InnerText = reportserver.Attributes["family"].InnerText;
									reportserverNode.Attributes.Append(nameAtt);
									reportserverNode.Attributes.Append(typeAtt);

									// Children are written in the order label, configpath,
									// comment, servername. Label and comment start out empty.
									reportserverNode.AppendChild(labelNode);
									reportserverNode.AppendChild(configpathNode);
									reportserverNode.AppendChild(commentNode);
									reportserverNode.AppendChild(servernameNode);
									reports.DocumentElement.AppendChild(reportserverNode);
								}							
							}
							catch(Exception e)
							{
								_consoleTraceHelper.error(string.Format("Import of solution file {0} failed !", projectFileName));
								_consoleTraceHelper.error(e);
							}
						}
					}

					// The import result is written straight to the reports file, and loadReports
					// then reads it back.
					XmlTextWriter textWriter = new XmlTextWriter(CST_REPORT_FILE, System.Text.Encoding.UTF8);
					textWriter.Formatting = Formatting.Indented;
					textWriter.WriteStartDocument(true);
					reports.WriteTo(textWriter);
					textWriter.Close();

				}
				catch (Exception e)
				{
					_consoleTraceHelper.error("Error in old reports import");
					_consoleTraceHelper.error(e);

				}
				finally
				{
					// The info alert opened before the import is closed whether or not the import
					// failed.
					_Console.FastDialog.closeAlert();
				}
			}
		}

		/// <summary>
		/// Save the modified reports in config directory
		/// </summary>
		public bool saveReports()
		{
			bool ret = true;
			try
			{
				XmlDocument fullDoc = new XmlDocument();
				fullDoc.LoadXml("<reportservers/>");
				// SortedList enumerates by key, so servers are saved in name order, not in their
				// original file order.
				foreach (XmlDocument report in _lstReports.Values)
				{
					XmlNode newNode = fullDoc.ImportNode(report.DocumentElement, true);
					fullDoc.DocumentElement.AppendChild(newNode);
					if (newNode.SelectSingleNode("./module")!=null)
					{
						newNode.RemoveChild(newNode.SelectSingleNode("./module"));
					}
				}
				XmlTextWriter textWriter = new XmlTextWriter(CST_REPORT_FILE+".tmp", System.Text.Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.WriteStartDocument(true);
				// WriteContentTo is used so the declaration written by WriteStartDocument is not
				// followed by a second one.
				fullDoc.WriteContentTo(textWriter);
				textWriter.Close();
				if (File.Exists(CST_REPORT_FILE))
				{
					// The existing file is only deleted once the new one has been written in full.
					File.Delete(CST_REPORT_FILE);
				}
				File.Move(CST_REPORT_FILE+".tmp", CST_REPORT_FILE);
			}
			catch (Exception)
			{
				// Any failure only turns into a false return value. Nothing is traced or shown to
				// the user.
				ret = false;
			}
			return ret;
		}
    }
}
