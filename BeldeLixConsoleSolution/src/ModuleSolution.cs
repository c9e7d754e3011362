/*
 * Manages the console's list of solutions, kept in a single solutions.xml under the configuration
 * home. moduleLoad fetches the module's configuration, text and trace helpers and icon; moduleInit
 * relies on those helpers, builds the scope pane and view control, and fills the list. If
 * solutions.xml is absent, importOldSolutions first gathers solutions from older per-configuration
 * files into it, then loadSolutions reads it into a CAdxSolutionList. The list is shared state:
 * DelSolution removes from it and saveSolutions rewrites the whole file from it.
 */
using System;
using System.IO;                         //DirectoryInfo
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;

using log4net;

using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Components;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.Solution
{
  /// <summary>
  /// Description résumée de ModuleSolution.
  /// </summary>
  /// 
  public class ModuleSolution : CModule
  {

    /// <summary>
    /// Logger keyed on the declaring type; each module property accessor and public method below
    /// logs its own name at info level.
    /// </summary>
    private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    //Constantes
    public const string CST_HELP_FILE = "ADX_Help_Install.chm";
    public const string CST_MODULE_ICON_NAME = "console32.ico";
    /// <summary>
    /// Joined with Config.CONFIGHOME by the instance field below; that full path is the file the
    /// import writes and loadSolutions and saveSolutions read and overwrite.
    /// </summary>
    public const string CST_SOLUTION_FILENAME = "solutions.xml";
    //
    public readonly string CST_SOLUTION_FILE = Config.CONFIGHOME + Config.PLATFORMSEP + CST_SOLUTION_FILENAME;

    //Variables Locales
    private IText _consoleTextHelper;
    private ITrace _consoleTraceHelper;
    /// <summary>
    /// Replaced on every call to loadSolutions and stays null until it or the property setter
    /// assigns it.
    /// </summary>
    private CAdxSolutionList _adxSolutionList;
    /*******************************************************/
    //Pages du module
    private SolutionScopePane _solutionScopePane;

    //Composant de visu
    private SolutionCtrl _solutionCtrl;

    ///<summary>Constructeur par défaut</summary>
    public ModuleSolution()
    {
      // The property setters used here are the logging overrides below, so these assignments are
      // logged too.
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      //
      ModuleName = "Solution";
      ModuleText = "Solutions";
      Position = 10;
    }//Fin ModuleSolution

    /// <summary>
    /// ModuleName is the key moduleLoad uses for Config.getConfig and for the text id "lblModule" +
    /// ModuleName, e.g. "lblModuleSolution".
    /// </summary>
    public override string ModuleName
    {
      get
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        return _moduleName;
      }
      set
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
        _moduleName = value;
      }
    }

    public override string ModuleText
    {
      get
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        return _moduleText;
      }
      set
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
        _moduleText = value;
      }
    }

    /// <summary>
    /// Filled by moduleLoad, either with the module's own icon or with the generic fallback icon.
    /// </summary>
    public override Icon ModuleIcon
    {
      get
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        return _moduleIcon;
      }
      set
      {
        if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
        if (log.IsDebugEnabled) log.Debug("[value=\"" + value + "\"]");
        _moduleIcon = value;
      }
    }


    public SolutionCtrl SolutionCtrl
    {
      get { return this._solutionCtrl; }
      set { this._solutionCtrl = value; }
    }


    public SolutionScopePane SolutionScopePane
    {
      get { return this._solutionScopePane; }
      set { this._solutionScopePane = value; }
    }


    public CAdxSolutionList CAdxSolutionList
    {
      get { return this._adxSolutionList; }
      set { this._adxSolutionList = value; }
    }

    public IText TextHelper
    {
      get { return this._consoleTextHelper; }
      set { this._consoleTextHelper = value; }
    }

    public ITrace TraceHelper
    {
      get { return this._consoleTraceHelper; }
      set { this._consoleTraceHelper = value; }
    }


    /// <summary>
    /// Must run before moduleInit, which uses _consoleTraceHelper and _consoleTextHelper straight
    /// away; ModuleText set in the constructor is replaced here by the localized label.
    /// </summary>
    public override bool moduleLoad()
    {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      //Récupère l'instance de configuration
      _moduleConfig = Config.getConfig(_moduleName);
      //Récupère l'instance de ressources textuelles
      _consoleTextHelper = RessourceHelper.getText(_moduleConfig);
      //Affecte le texte au module à partir de son ID dans le fichier texte
      ModuleText = _consoleTextHelper.getText("lblModule" + ModuleName);
      //
      _consoleTraceHelper = _moduleConfig.MODULETRACE;
      _consoleTraceHelper.info(string.Format(_consoleTextHelper.getText("Module {0} traces activées"), ModuleName));
      //Récupère et charge l'icône du module
      Icon moduleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, CST_MODULE_ICON_NAME, _moduleConfig);
      // When the module icon cannot be found, an error is traced and the generic icon is loaded
      // instead; the method returns true either way.
      if (moduleIcon != null)
      {
        ModuleIcon = moduleIcon;
        _consoleTraceHelper.info(string.Format(_consoleTextHelper.getText("Module {0} icône chargée"), ModuleName));
      }
      else
      {
        _consoleTraceHelper.error(string.Format(_consoleTextHelper.getText("Module {0} icône non trouvée, utilisation de la valeur par défaut"), ModuleName));
        ModuleIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "unknow32.ico", _moduleConfig);
      }//End if

      return true;
    }//Fin moduleLoad

    /// <summary>
    /// Returns false either when base initialisation fails, before any pane exists, or when the
    /// configuration disables the module; in the latter case the panes and the solution list are
    /// still built.
    /// </summary>
    public override bool moduleInit(IConsole pConsole)
    {
      //Code d'initialisation du module
      //Préparation des différentes pages d'édit (onglets) du module
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[pConsole=\"" + pConsole + "\"]");
      //
      bool ret = true;

      _consoleTraceHelper.info(string.Format(_consoleTextHelper.getText("Début initialisation module {0}"), ModuleName));
      //------------------------------
      bool retLoadModuleConfigFile = base.moduleInit(pConsole);
      if (!retLoadModuleConfigFile)
      {
        _consoleTraceHelper.fatal(string.Format(_consoleTextHelper.getText("Module {0} initialisation échouée !"), ModuleName));
        return false;
      }
      /************ SCOPE PANE INITIALISATION ************************/
      _solutionScopePane = new SolutionScopePane(_moduleConfig);
      // The pane gets the module and this._Console, which is read only after base.moduleInit has
      // run.
      _solutionScopePane.Module = (IModule)this;
      _solutionScopePane.Console = this._Console;
      //
      this._moduleScopePane = _solutionScopePane;
      /************ VIEW PANE INITIALISATION ************************/
      _solutionCtrl = new SolutionCtrl(this, (SolutionScopePane)this._moduleScopePane, _moduleConfig);
      // Pane and control hold references to each other; the control receives the same pane
      // instance through _moduleScopePane.
      this._solutionScopePane.SolutionCtrl = _solutionCtrl;
      /*************************************************************/
      //Chargement des solutions
      if (!File.Exists(CST_SOLUTION_FILE))
        importOldSolutions();
      // Runs after any import so an imported file is read; if no legacy folder was found no file
      // exists and an empty list is created.
      loadSolutions();

      // Called only once _adxSolutionList has been assigned by loadSolutions.
      _solutionScopePane.createElements();


      // Comparisons ignore case: "False" or "OFF" disables the module, while any other value,
      // including a missing one, keeps the result true.
      string param = this._moduleConfig.getValue(_moduleConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_ENABLED_KEY));
      if ((string.Compare(param, "false", true) == 0) || string.Compare(param, "off", true) == 0)
        ret = false;

      _consoleTraceHelper.info(string.Format(_consoleTextHelper.getText("Initialisation module {0} fini avec success"), ModuleName));
      return ret;
    }


    /// <summary>
    /// import the old solutions in file format
    /// </summary>
    public void importOldSolutions()
    {
      // Looks for a subfolder named "Solutions" (any case) directly under
      // Config.DEFAULTCONFIGHOME; each of its subfolders is one old configuration.
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      _consoleTraceHelper.info(_consoleTextHelper.getText("Lancement import des solutions existantes"));
      //
      string oldConfigSolutionPath = null;
      //récupère le fichier de solutions
      string[] subdir = Directory.GetDirectories(Config.DEFAULTCONFIGHOME);
      foreach (string strPath in subdir)
      {
        DirectoryInfo dirinfo = new DirectoryInfo(strPath);
        if (string.Compare(dirinfo.Name, "Solutions", true) == 0)
        {
          oldConfigSolutionPath = strPath;
          break;
        }
      }

      // Without a legacy folder nothing is written, so no solutions.xml is created here.
      if (oldConfigSolutionPath != null)
      {
        try
        {
          // Inner try logs any failure; the outer finally always closes the alert opened below,
          // even if that failure came from showing it.
          try
          {
            _Console.FastDialog.alert(IConsoleAlertIcon.Info, _consoleTextHelper.getText("msgOldSolutionsImport"));

            XmlDocument xmlSolutions = new XmlDocument();
            xmlSolutions.InnerXml = "<solutions/>";
            // retrieve the solution file of each configuration
            string[] subdir2 = Directory.GetDirectories(oldConfigSolutionPath);
            foreach (string strPath2 in subdir2)
            {
              DirectoryInfo dirinfo2 = new DirectoryInfo(strPath2);
              // Expected file name is the folder name plus a suffix, e.g. folder "Prod" gives
              // "Prod.listsolutions.xml", matched ignoring case.
              string strListSolutionFileName = dirinfo2.Name + ".listsolutions.xml";
              string solFilePath = null;
              string[] fichiers = Directory.GetFiles(strPath2);
              foreach (string fic in fichiers)
              {
                FileInfo fi2 = new FileInfo(fic);
                if (string.Compare(fi2.Name, strListSolutionFileName, true) == 0)
                {
                  strListSolutionFileName = fi2.Name;
                  solFilePath = fic;
                  break;
                }
              }

              // Per-file try, so one unreadable file is logged and the remaining folders are still
              // imported.
              try
              {
                // Check if the file exists before opening it
                if (solFilePath != null)
                {
                  XmlDocument newSolutions = new XmlDocument();
                  newSolutions.Load(solFilePath);
                  XmlNode oldSolutionNode = newSolutions.SelectSingleNode("/solutions/solution");

                  // Only the first solution of each old file is taken, and only if it has a type
                  // attribute and a non-empty servername; a missing servername element throws and
                  // lands in the catch below.
                  if ((oldSolutionNode != null) && (oldSolutionNode.Attributes["type"] != null) &&
                    (oldSolutionNode.SelectSingleNode("./servername").InnerText != ""))
                  {
                    // ImportNode makes a deep copy owned by the target document, which AppendChild
                    // requires.
                    XmlNode newSolutionNode = xmlSolutions.ImportNode(oldSolutionNode, true);
                    xmlSolutions.DocumentElement.AppendChild(newSolutionNode);
                  }
                }//End if solFilePath != null
              }
              catch (System.Exception exc)
              {
                _consoleTraceHelper.error(string.Format("Import of solution file {0} failed !", solFilePath));
                _consoleTraceHelper.error(exc);
              }//End try
            }//End foreach

            // Write the XML file
            XmlTextWriter sw = new XmlTextWriter(CST_SOLUTION_FILE, System.Text.Encoding.UTF8);
            sw.Formatting = Formatting.Indented;
            // Passing true writes standalone="yes" in the XML declaration.
            sw.WriteStartDocument(true);
            xmlSolutions.WriteTo(sw);
            sw.Close();
          }
          catch (System.Exception exc)
          {
            _consoleTraceHelper.error("Error in old solutions import");
            _consoleTraceHelper.error(exc);
          }
          //End try
        }
        finally
        {
          _Console.FastDialog.closeAlert();
        }
      }

      _consoleTraceHelper.info(_consoleTextHelper.getText("Lancement import des solutions existantes"));
    }



    /// <summary>
    /// Any read or parse failure ends with an empty list, a ".bak" copy of the file and an error
    /// box, so initialisation continues.
    /// </summary>
    public void loadSolutions()
    {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      // Check if the file exists before opening it
      if (File.Exists(CST_SOLUTION_FILE))
      {
        try
        {
          XmlDocument xmlSolutions = new XmlDocument();
          xmlSolutions.Load(CST_SOLUTION_FILE);
          // On vérifie que les noms des solutions sont uniques
          XmlNodeList lstSolution = xmlSolutions.SelectNodes("/solutions/solution");
          foreach (XmlNode xmlSolution in lstSolution)
          {
            // Solutions without a name attribute are kept and skipped by the duplicate check.
            if (xmlSolution.Attributes["name"] == null)
              continue;
            // A solution is removed when its name matches more than one node at the time it is
            // checked; e.g. with two entries named "Test", the first sees a count of 2 and is
            // dropped, the second then matches only itself and stays.
            XmlNodeList lst = xmlSolutions.SelectNodes("/solutions/solution[@name=" + toXPathLiteral(xmlSolution.Attributes["name"].InnerText) + "]");
            if (lst.Count > 1)
            {
              xmlSolution.ParentNode.RemoveChild(xmlSolution);
              MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_SOLUTION_FILE + "\r\n"
                            + _consoleTextHelper.getText("errDuplicatKey") + " - " + xmlSolution.Attributes["name"].InnerText,
                _consoleTextHelper.getText("msgloadSolutions"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
          
          // init solution adxsolutionlist
          try
          {
            _adxSolutionList = new CAdxSolutionList(xmlSolutions, _moduleConfig);
          }
          catch (System.Exception exc)
          {
            _consoleTraceHelper.error(string.Format("Adding solution to solution list from file {0} failed !", CST_SOLUTION_FILE));
            _consoleTraceHelper.error(exc);
            // Rethrown so the outer handler below makes the backup and falls back to an empty
            // list.
            throw exc;
          }
        }
        catch (System.Exception exc)
        {
          _consoleTraceHelper.error(string.Format("Loading of solution file {0} failed !", CST_SOLUTION_FILE));
          _consoleTraceHelper.error(exc);
          // Keep a copy of the unreadable file so a later save does not lose its content.
          try
          {
            // Overwrites any previous backup; a failed copy is only traced.
            File.Copy(CST_SOLUTION_FILE, CST_SOLUTION_FILE + ".bak", true);
          }
          catch (System.Exception excCopy)
          {
            _consoleTraceHelper.error(excCopy);
          }
          // The empty XmlDocument has no root element; this is the same fallback used when the
          // file is missing.
          _adxSolutionList = new CAdxSolutionList(new XmlDocument(), _moduleConfig);
          MessageBox.Show(_consoleTextHelper.getText("errLoadFile") + " - " + CST_SOLUTION_FILE + "\r\n" + exc.Message, _consoleTextHelper.getText("msgloadSolutions"), MessageBoxButtons.OK, MessageBoxIcon.Error);
        }//End try
      }
      else
        _adxSolutionList = new CAdxSolutionList(new XmlDocument(), _moduleConfig);
    }

    /// <summary>
    /// Save the solution list in the file
    /// </summary>
    public void saveSolutions()
    {
      // Rewrites the whole file from the in-memory list; there is no try here, so write errors
      // reach the caller.
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      // Parse in XML
      XmlDocument xmlSolutions = getSolutionList().toXml();
      // Write the XML file
      XmlTextWriter sw = new XmlTextWriter(CST_SOLUTION_FILE
        , System.Text.Encoding.UTF8);
      sw.Formatting = Formatting.Indented;
      sw.WriteStartDocument(true);
      xmlSolutions.WriteTo(sw);
      sw.Close();
    }

    /// <summary>
    /// Removes by name from the shared list, then saves immediately so the file matches the list.
    /// </summary>
    public void DelSolution(IAdxSolution padxSol)
    {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[padxSol=\"" + padxSol.Name + "\"]");
      getSolutionList().Remove(padxSol.Name);
      saveSolutions();
    }//fin DelSolution


    /// <summary>
    /// Returns null if loadSolutions has not yet run, so saveSolutions and DelSolution depend on
    /// it.
    /// </summary>
    public CAdxSolutionList getSolutionList()
    {
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      return _adxSolutionList;
    }//Fin getSolutionList

    /// <summary>
    /// XPath 1.0 string literals have no escape character, so the quote type is chosen from the
    /// content: O'Neil becomes "O'Neil", and a'b"c becomes concat('a', "'", 'b"c').
    /// </summary>
    private static string toXPathLiteral(string value)
    {
      if (value.IndexOf('\'') < 0)
        return "'" + value + "'";
      if (value.IndexOf('"') < 0)
        return "\"" + value + "\"";
      return "concat('" + value.Replace("'", "', \"'\", '") + "')";
    }
  }//Fin Class
}//Fin NameSpace
