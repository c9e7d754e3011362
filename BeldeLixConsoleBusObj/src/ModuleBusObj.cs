using System;
using System.Drawing;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using System.Text;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using System.Collections;
using BeldeLix.Console.Modules;

namespace BeldeLix.Console.BusObj
{
	/// <summary>
	///    This classe manage the Business Objects module.
	/// </summary>
	public class ModuleBusObj : CModule
	{
		public const string CST_HELP_FILE = "ADX_Help_Install.chm";
		public const string CST_MODULE_ICON_NAME = "bo32.ico";
		public const string CST_BUSOBJ_FILENAME = "busobjs.xml";
		/// <summary>
		/// Instance field built from the configuration folder and platform separator when the
		/// module is constructed, so later changes to either are not picked up.
		/// </summary>
		public readonly string CST_BUSOBJ_FILE = Config.CONFIGHOME + Config.PLATFORMSEP + CST_BUSOBJ_FILENAME;

		/// <summary>
		/// Console text helper
		/// </summary>
		private IText _consoleTextHelper;
		private ITrace _consoleTraceHelper;
		private CToolBarButton[] _toolBarButtons;
		private XmlDocument _xmlBusObjs = new XmlDocument();
		private SortedList _lstBusObjs = new SortedList();
		private BusObjScopePane _busobjScopePane;
		private BusObjCtrl _busobjCtrl;

		/// <summary>
		/// Class constructor.
		/// </summary>
		public ModuleBusObj()
		{
			// The text here is a placeholder; moduleLoad replaces it with the localized
			// "lblModule" + ModuleName text.
			ModuleName = "Business_Objects";
			ModuleText = "Serveurs Business Objects";
			Position = 50;
		}

		public override string ModuleName
		{
			get
			{
				return _moduleName;
			}
			set
			{
				_moduleName = value;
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
				_moduleText = value;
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
				_moduleIcon = value;
			}
		}

		///<summary>
		/// load all module ressources
		///</summary>
		public override bool moduleLoad()
		{
			// moduleLoad must run before moduleInit, because moduleInit uses the trace helper and
			// configuration set here.
			_moduleConfig = Config.getConfig(_moduleName);
			_consoleTextHelper = RessourceHelper.getText(_moduleConfig);
			ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);

			_consoleTraceHelper = _moduleConfig.MODULETRACE;
			// Load the module icon
			Icon wIcon;
			wIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, ModuleBusObj.CST_MODULE_ICON_NAME, _moduleConfig);
			if (wIcon != null)
			{
				ModuleIcon = wIcon;
				_consoleTraceHelper.info(String.Format("Module {0} icon loaded", ModuleName));
			}
			else
			{
				_consoleTraceHelper.error(String.Format("Module {0} icon not found, using defaults", ModuleName));
				// Fallback icon if the module icon resource is missing; it may itself be null.
				ModuleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);
			}
			return true;
		}

		///<summary>
		/// init the module
		///</summary>
		///<param name="pConsole">
		/// the console caller reference
		///</param>
		public override bool moduleInit(IConsole pConsole)
		{
			bool wRes = true;
			_consoleTraceHelper.info(String.Format("Begin module {0} initialization", ModuleName));
			// First make the base class initialization
			if(!base.moduleInit(pConsole))
			{
				_consoleTraceHelper.fatal(string.Format("Module {0} initialization has failed !", ModuleName));
				return false;
			}
			//specific init
			_busobjScopePane = new BusObjScopePane(_moduleConfig);
			_busobjScopePane.Module = this;
			_busobjScopePane.Console = this._Console;
			// The scope pane and controller reference each other, so the pane is created first,
			// then the controller, then the link back to the pane.
			_moduleScopePane = _busobjScopePane;
			_busobjCtrl = new BusObjCtrl(this, _busobjScopePane, _moduleConfig);
			_busobjScopePane.BusObjCtrl = _busobjCtrl;

			//chargement des infos
			this.loadBusObjs();
			_busobjScopePane.createElements();

			//control d'activation du module

			string wstrEnabledValue = _moduleConfig.getValue(_moduleConfig.getModuleParameter(BusObjCST.CST_MODULE_BUSOBJ_ENABLED_KEY));
			// Only "false" or "off", case-insensitive, disables the module. A missing or other
			// value leaves it enabled, while the success trace is logged either way.
			if (string.Compare(wstrEnabledValue, "false", true) == 0 || string.Compare(wstrEnabledValue, "off", true) == 0)
			{
				wRes = false;
			}
			_consoleTraceHelper.info(String.Format("Module {0} initialization ending with {1}", ModuleName, "success"));

			return wRes;
		}

		/// <summary>
		/// A missing file leaves the current list untouched. A load error keeps whatever entries
		/// were added before the failure, because the list is cleared only after the file parses.
		/// </summary>
		public void loadBusObjs()
		{
			//si le fichier xml contenant la description des serveurs existe. On charge
			if(System.IO.File.Exists(CST_BUSOBJ_FILE)) 
			{
				try 
				{
					this._xmlBusObjs.XmlResolver = null;
					this._xmlBusObjs.Load(CST_BUSOBJ_FILE);
					XmlNodeList wxmlnlBusobjs = _xmlBusObjs.SelectNodes("/busobjs/busobj");

					this._lstBusObjs.Clear();
					foreach(XmlNode wxmlnBusobj in wxmlnlBusobjs) 
					{
						//on nettoye les module
						if (wxmlnBusobj.SelectSingleNode("./module") != null)
							wxmlnBusobj.RemoveChild(wxmlnBusobj.SelectSingleNode("./module"));
						XmlDocument wxmlBusobj = new XmlDocument();
						wxmlBusobj.LoadXml(wxmlnBusobj.OuterXml);

						//gestion de doublons
						if (this._lstBusObjs.ContainsKey(wxmlnBusobj.Attributes["name"].InnerText))
						{
							MessageBox.Show(this._consoleTextHelper.getText("errLoadFile") + " - " + this.CST_BUSOBJ_FILE + "\r\n" + this._consoleTextHelper.getText("errDuplicatKey") + " - " + wxmlnBusobj.Attributes["name"].InnerText,
								this._consoleTextHelper.getText("msgloadBusObjs"),
								MessageBoxButtons.OK,
								MessageBoxIcon.Error);
						}
						else
						{
							this._lstBusObjs.Add(wxmlnBusobj.Attributes["name"].InnerText, wxmlBusobj);
						}
					}
				} 
				catch(Exception e) 
				{
					_consoleTraceHelper.error(String.Format("Loading of busobj file {0} failed !", CST_BUSOBJ_FILE));
					_consoleTraceHelper.error(e);
					MessageBox.Show(this._consoleTextHelper.getText("errLoadFile") + " - " + this.CST_BUSOBJ_FILE + "\r\n" + e.Message,
						this._consoleTextHelper.getText("msgloadBusObjs"),
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
				}
			}
		}

		/// <summary>
		///   Return the sorted list of busobj server
		///   Key => busobj_name
		///   Value => busobj document
		/// </summary>
		/// <returns></returns>
		public SortedList getBusObjServerList()
		{
			return this._lstBusObjs; 
		}

		public bool saveBusObjs()
		{
			bool wbOk = true;
			try
			{
				XmlDocument wxmlDoc = new XmlDocument();
				wxmlDoc.LoadXml("<busobjs/>");
				foreach(XmlDocument wxmlnBusObjDoc in this._lstBusObjs.Values)
				{
					// The document is imported before the module node is removed, so only the copy
					// is stripped and the in-memory server documents keep their module node.
					XmlNode wxmlnBusObj = wxmlDoc.ImportNode(wxmlnBusObjDoc.DocumentElement, true);
					wxmlDoc.DocumentElement.AppendChild(wxmlnBusObj);
					if (wxmlnBusObj.SelectSingleNode("./module") != null)
						wxmlnBusObj.RemoveChild(wxmlnBusObj.SelectSingleNode("./module"));

				}
				XmlTextWriter wtextWriter = new XmlTextWriter(CST_BUSOBJ_FILE + ".tmp", Encoding.UTF8);
				wtextWriter.Formatting = System.Xml.Formatting.Indented;
				wxmlDoc.WriteContentTo(wtextWriter);
				// The writer is not closed if WriteContentTo throws, leaving the file handle open
				// until finalization.
				wtextWriter.Close();
				// The old file is only replaced once the new one has been written in full. Any
				// exception just returns false.
				if(System.IO.File.Exists(CST_BUSOBJ_FILE)) 
					System.IO.File.Delete(CST_BUSOBJ_FILE);
				System.IO.File.Move(CST_BUSOBJ_FILE + ".tmp", CST_BUSOBJ_FILE);
			}
			catch(Exception)
			{
				wbOk = false;
			}
			return wbOk;
		}
	}
}
