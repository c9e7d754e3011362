/*
 * Registers a search-server module with the console host. moduleLoad reads the module's config
 * and, from it, sets up localized text, tracing and the icon. moduleInit then builds a scope pane
 * and a controller that point at each other and at the module, and loads the server definitions.
 * Those definitions come from an XML file in the config home and go into a sorted list keyed by
 * each entry's name attribute, one small XmlDocument per entry; saveExaleads writes the list back
 * to the file. moduleLoad must run first, because moduleInit and loadExaleads use the trace and
 * text helpers it sets.
 */
#region

using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

#endregion

namespace BeldeLix.Console.Exalead
{
	/// <summary>
	/// Summary description for ModuleExalead.
	/// </summary>
	public class ModuleExalead : CModule
	{
		#region Fields

		public const string CST_HELP_FILE = "ADX_Help_Install.chm";
		public const string CST_MODULE_ICON_NAME = "exalead32.ico";
		public const string CST_EXALEAD_FILENAME = "exaleads.xml";
		/// <summary>
		/// Built when the instance is created, from the config home, the platform separator and the
		/// file name.
		/// </summary>
		public readonly string CST_EXALEAD_FILE = string.Concat(Config.CONFIGHOME, Config.PLATFORMSEP, CST_EXALEAD_FILENAME);
		private IText _consoleTextHelper = null;
		private ITrace _consoleTraceHelper = null;
		private ExaleadScopePane _exaleadScopePane = null;
		private XmlDocument _xmlExaleads = new XmlDocument();
		/// <summary>
		/// Maps each name attribute to an XmlDocument holding one exalead element; the sorted keys
		/// also fix the element order in the saved file.
		/// </summary>
		private SortedList _lstExaleads = new SortedList();
		private ExaleadCtrl _exaleadCtrl = null;

		#endregion

		#region Contructors

		public ModuleExalead()
		{
			ModuleName = "Exalead";
			ModuleText = "Serveur de recherche exalead";
			Position = 22;
		}

		#endregion

		#region Methods

		public override string ModuleName {
			get {
				return (_moduleName);
			}

			set {
				_moduleName = value;
			}
		}

		public override string ModuleText {
			get {
				return (_moduleText);
			}

			set {
				_moduleText = value;
			}
		}

		public override Icon ModuleIcon {
			get {
				return (_moduleIcon);
			}

			set {
				_moduleIcon = value;
			}
		}

		public override bool moduleLoad()
		{
			// Everything below depends on this config: the text helper, the trace helper and both
			// icon lookups.
			_moduleConfig = Config.getConfig(_moduleName);
			_consoleTextHelper = (IText)RessourceHelper.getText(_moduleConfig);
			ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);
			_consoleTraceHelper = _moduleConfig.MODULETRACE;
			Icon obj = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, _moduleConfig);
			if (obj != null) {
				ModuleIcon = obj;
				_consoleTraceHelper.info(string.Format("Module {0} icon loaded", ModuleName));
			} else {
				_consoleTraceHelper.error(string.Format("Module {0} icon not found, using defaults", ModuleName));
				// Fallback icon, used when the module's own icon resource is not found.
				ModuleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);
			}

			return (true);
		}

		public ExaleadScopePane ExaleadScopePane {
			get {
				return _exaleadScopePane;
			}
		}

		public ExaleadCtrl ExaleadCtrl {
			get {
				return _exaleadCtrl;
			}
		}

		public override bool moduleInit(IConsole pConsole)
		{
			bool bOk = true;
			_consoleTraceHelper.info(string.Format("Begin module {0} initialization", ModuleName));
			// Returning here leaves the pane and the controller unset, so ExaleadScopePane and
			// ExaleadCtrl stay null.
			if (!(base.moduleInit(pConsole))) {
				_consoleTraceHelper.fatal(string.Format("Module {0} initialization has failed !", ModuleName));
				return (false);
			}

			_exaleadScopePane = new ExaleadScopePane(_moduleConfig);
			_exaleadScopePane.Module = this;
			_exaleadScopePane.Console = _Console;
			_moduleScopePane = _exaleadScopePane;
			// The controller gets the pane, and the pane is handed the controller on the next
			// line, so each can reach the other.
			_exaleadCtrl = new ExaleadCtrl(this, _exaleadScopePane, _moduleConfig);
			_exaleadScopePane.ExaleadCtrl = _exaleadCtrl;
			// Loading happens before createElements, so the pane is built with the list already
			// filled.
			loadExaleads();
			_exaleadScopePane.createElements();
			string sEnabled = _moduleConfig.getValue(_moduleConfig.getModuleParameter(ExaleadCST.CST_MODULE_EXALEAD_ENABLED_KEY));
			// Only "false" or "off", in any letter case, disable the module; any other value keeps
			// true. The pane is built and success is logged either way, so the false only informs
			// the caller.
			if (String.Compare(sEnabled, "false", true) == 0 || String.Compare(sEnabled, "off", true) == 0) bOk = false;
			_consoleTraceHelper.info(string.Format("Module {0} initialization ending with success", ModuleName));
			return (bOk);
		}

		public void loadExaleads()
		{
			// With no file, nothing is shown and the list keeps whatever it held before.
			if (File.Exists(CST_EXALEAD_FILE)) {
				try {
					_xmlExaleads.Load(CST_EXALEAD_FILE);
					XmlNodeList lstNodes = _xmlExaleads.SelectNodes("/exaleads/exalead");
					// The list is cleared only after the file parses, so a load failure leaves the
					// previous entries in place.
					_lstExaleads.Clear();
					foreach (XmlNode xNode in lstNodes) {
						// The first module child is dropped before the copy is made, so it is
						// neither kept in memory nor saved.
						if (xNode.SelectSingleNode("./module") != null) xNode.RemoveChild(xNode.SelectSingleNode("./module"));
						XmlDocument xml = new XmlDocument();
						xml.LoadXml(xNode.OuterXml);
						// On a duplicate name the first entry wins and each later one is reported
						// and skipped. A missing name attribute throws, which the catch below
						// reports, keeping the entries added so far.
						if (_lstExaleads.ContainsKey(xNode.Attributes["name"].InnerText)) {
							string sMess = _consoleTextHelper.getText("errLoadFile") + " - " + CST_EXALEAD_FILE + "\r\n" + _consoleTextHelper.getText("errDuplicatKey") + " - " + xNode.Attributes["name"].InnerText;
							MessageBox.Show(sMess, _consoleTextHelper.getText("msgloadExaleads"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						} else {
							_lstExaleads.Add(xNode.Attributes["name"].InnerText, xml);
						}
					}
				} catch (Exception e) {
					_consoleTraceHelper.error(string.Format("Loading of exalead file {0} failed !", CST_EXALEAD_FILE));
					_consoleTraceHelper.error(e);
					string sMess = _consoleTextHelper.getText("errLoadFile") + " - " + CST_EXALEAD_FILE + "\r\n" + e.Message;
					MessageBox.Show(sMess, _consoleTextHelper.getText("msgloadExaleads"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
		}

		/// <summary>
		/// Returns the live list itself, so changes callers make to it are what saveExaleads
		/// writes.
		/// </summary>
		public SortedList getExaleadServerList()
		{
			return _lstExaleads;
		}

		/// <summary>
		/// Rewrites the whole file from the in-memory list, in key order since the list is sorted.
		/// The old file is only replaced once the new one has been written in full; any
		/// exception is swallowed and reported only as false.
		/// </summary>
		public bool saveExaleads()
		{
			bool bOk = true;
			try {
				XmlDocument xDocObjsEditor = new XmlDocument();
				xDocObjsEditor.LoadXml("<exaleads/>");
				foreach (XmlDocument xDoc in _lstExaleads.Values) {
					XmlNode oxNode = xDocObjsEditor.ImportNode(xDoc.DocumentElement, true);
					xDocObjsEditor.DocumentElement.AppendChild(oxNode);
					// The module child is removed from the imported copy only; the stored
					// documents are left as they were.
					if (oxNode.SelectSingleNode("./module") != null) oxNode.RemoveChild(oxNode.SelectSingleNode("./module"));
				}

				var xmlWritter = new XmlTextWriter(CST_EXALEAD_FILE + ".tmp", Encoding.UTF8);
				xmlWritter.Formatting = Formatting.Indented;
				xDocObjsEditor.WriteContentTo(xmlWritter);
				xmlWritter.Close();
				// The target is deleted first because File.Move does not overwrite an existing
				// file.
				if (File.Exists(CST_EXALEAD_FILE)) File.Delete(CST_EXALEAD_FILE);
				File.Move(CST_EXALEAD_FILE + ".tmp", CST_EXALEAD_FILE);
			} catch (Exception) {
				bOk = false;
			}

			return (bOk);
		}

		#endregion
	}
}
