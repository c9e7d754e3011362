/*
 * Builds and maintains the console's scope tree of Exalead server entries, and keeps the module
 * menu and toolbars in step with the current selection. createElements turns each XmlDocument from
 * ModuleExalead.getExaleadServerList() into one top-level node and records it in
 * _lstExaleadElements under the definition's name attribute. NewExalead and DelExalead edit that
 * server list, save it, edit the same map, and rebuild Elements from the map's values. Select and
 * double-click handlers set SelectedElement and call initMenu, and the double-click handlers also
 * ask ExaleadCtrl to load a result pane. loadExaleadServer connects to a server, downloads its
 * publications and runtimes XML files, and hangs child nodes under the server's top-level node
 * taken from the map, so createElements or NewExalead must have added that node first.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Windows.Forms;
using log4net;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.AdxComponents;

namespace BeldeLix.Console.Exalead
{
  /// <summary>
  /// Class : BeldeLix.Console.Exalead.ExaleadScopePane
  /// </summary>
  public class ExaleadScopePane : CModuleScopePane
  {
    /// <summary>
    /// One logger shared by all instances; every member logs its own method name at Info level and
    /// its argument values at Debug level, only when those levels are enabled.
    /// </summary>
    private static readonly ILog log = LogManager.GetLogger( MethodBase.GetCurrentMethod().DeclaringType );
    /// <summary>
    /// Configuration given to the constructor and passed to every resource, text, server and
    /// component lookup in this class.
    /// </summary>
    private Config _cfgConfig;
    private IText _consoleTextHelper;
    private ITrace _consoleTraceHelper;
    private ExaleadCtrl _exaleadCtrl;
    /// <summary>
    /// Maps each server's name attribute to its top-level scope element. Being a SortedList, its
    /// values come out in key order, and NewExalead, DelExalead and loadExaleadServer rebuild
    /// Elements from them in that order. loadExaleadServer also looks up the parent node here.
    /// </summary>
    private SortedList _lstExaleadElements = new SortedList();

    /// <summary>
    /// pConfig must not be null: pConfig.MODULETRACE is read directly, and the Debug log reads
    /// pConfig.CONFIGNAME whenever Debug is enabled.
    /// </summary>
    public ExaleadScopePane(Config pConfig)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pConfig=\"" + pConfig.CONFIGNAME + "\"]" );
      }

      _cfgConfig = pConfig;
      _consoleTextHelper = RessourceHelper.getText(_cfgConfig);
      _consoleTraceHelper = pConfig.MODULETRACE;
    }

    ///<summary>
    /// Propriété Module
    ///</summary>
    public override IModule Module
    {
      get {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        return base.Module;
      }
      set {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        if ( log.IsDebugEnabled ) {
          log.Debug( "[value=\"" + value + "\"]" );
        }
        // Assigning a module rebuilds the menus at once, and initMenu reaches the module through
        // ModuleExalead. A value that is not a ModuleExalead therefore fails there with an
        // InvalidCastException.
        base.Module = value;
        initMenu();
      }
    }

    ///<summary>
    /// Propriété ModuleExalead
    ///</summary>
    public ModuleExalead ModuleExalead
    {
      get {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        // An explicit cast, so it throws InvalidCastException when the module is of another type
        // and yields null when no module is set.
        return (ModuleExalead) Module;
      }
      set {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        if ( log.IsDebugEnabled ) {
          log.Debug( "[value=\"" + value + "\"]" );
        }
        // Goes through the Module setter, so initMenu runs on each assignment.
        Module = value;
      }
    }

    ///<summary>
    /// Propriété ExaleadCtrl
    ///</summary>
    public virtual ExaleadCtrl ExaleadCtrl
    {
      get {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        return _exaleadCtrl;
      }
      set {
        if ( log.IsInfoEnabled ) {
          log.Info( MethodBase.GetCurrentMethod().Name );
        }
        if ( log.IsDebugEnabled ) {
          log.Debug( "[value=\"" + value + "\"]" );
        }
        // Must be set before any handler that calls _exaleadCtrl runs. NewExalead, RefreshExalead,
        // the menu and double-click handlers and loadExaleadServer all dereference it.
        _exaleadCtrl = value;
      }
    }

    ///<summary>
    /// Initialisation du scope menu (élément) et toolbar
    ///</summary>
    public void initMenu()
    {
      // Rebuilds every menu entry and toolbar button from scratch on each call. It is called from
      // the Module setter and from every selection handler, so the menu shape always follows
      // whether an element is currently selected.
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }

      // The 16-named icons go to the small scope toolbar built at the end. The 24-named buttons
      // further down go to the module toolbar.
      CToolBarButton btnAddExaleadSmall = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead16new.ico", _cfgConfig),
                                                              new EventHandler(NewExalead));
      btnAddExaleadSmall.ToolTipText = _consoleTextHelper.getText("tipAddExalead");
      btnAddExaleadSmall.Text = _consoleTextHelper.getText("btnAddExalead");
      CToolBarButton btnDelExaleadSmall = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead16del.ico", _cfgConfig),
                                                              new EventHandler(DelExalead));
      btnDelExaleadSmall.ToolTipText = _consoleTextHelper.getText("tipDelExalead");
      btnDelExaleadSmall.Text = _consoleTextHelper.getText("btnDelExalead");

      CToolBarButton btnAddExalead = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadnew24.ico", _cfgConfig),
                                                              new EventHandler(NewExalead));
      btnAddExalead.ToolTipText = _consoleTextHelper.getText("tipAddExalead");
      btnAddExalead.Text = _consoleTextHelper.getText("btnAddExalead");
      CToolBarButton btnDelExalead = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleaddel24.ico", _cfgConfig),
                                                              new EventHandler(DelExalead));
      btnDelExalead.ToolTipText = _consoleTextHelper.getText("tipDelExalead");
      btnDelExalead.Text = _consoleTextHelper.getText("btnDelExalead");
      // This separator instance, like btnRefreshExalead, btnSepHelp and btnHelpExalead, is put
      // into both the module toolbar array and the scope toolbar array.
      CToolBarButton btnSepExalead = new CToolBarButton();
      btnSepExalead.Separator = true;
      CToolBarButton btnRefreshExalead = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh_exalead24.ico", _cfgConfig),
                                                              new EventHandler(RefreshExalead));
      // The refresh button gets a tooltip but no Text, so the Text comparison in RefreshExalead
      // never matches it.
      btnRefreshExalead.ToolTipText = _consoleTextHelper.getText("tipRefreshExalead");
      CToolBarButton btnSepHelp = new CToolBarButton();
      btnSepHelp.Separator = true;
      CToolBarButton btnHelpExalead = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help24.ico", _cfgConfig),
                                                            new EventHandler(HelpExalead));
      btnHelpExalead.ToolTipText = _consoleTextHelper.getText("tipHelpExalead");

      CMenuEntry mnuNewExaleadMaster = new CMenuEntry(_consoleTextHelper.getText("mnuNewExalead"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead16new.ico", _cfgConfig),
                                                new EventHandler(NewExalead));

      CMenuEntry mnuDelExaleadMaster = new CMenuEntry(_consoleTextHelper.getText("mnuSupprExalead"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead16del.ico", _cfgConfig),
                                                new EventHandler(DelExalead));

      CMenuEntry mnuSepExaleadMaster = new CMenuEntry();
      mnuSepExaleadMaster.Separator = true;

      CMenuEntry mnuRefreshExaleadMaster = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshExalead"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh_exalead.ico", _cfgConfig),
                                                new EventHandler(RefreshExalead));

      // The four children passed here are replaced by the Childs assignment in either branch
      // below.
      CMenuEntry mnuExalead = new CMenuEntry(_module.ModuleText,
                                                (CMenuEntry)mnuNewExaleadMaster,
                                                (CMenuEntry)mnuDelExaleadMaster,
                                                (CMenuEntry)mnuSepExaleadMaster,
                                                (CMenuEntry)mnuRefreshExaleadMaster);

      // Entries for the per-server views (configuration, runtimes, services, publications) are
      // offered only while a scope element is selected.
      if (getSelectedElement() != null)
      {
        getSelectedElement();

        CMenuEntry mnuAffExaleadServer = new CMenuEntry(_consoleTextHelper.getText("mnuAffExaleadServer"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadconfig16.ico", _cfgConfig),
                                                new EventHandler(menuExaleadServer_Clicked));
        CToolBarButton btnAffExaleadServer = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadconfig24.ico", _cfgConfig),
                                                new EventHandler(menuExaleadServer_Clicked));
        // Each view button's Text comes from a resource key (btnConfig, btnExaleadRuntimes,
        // btnExaleadServices, btnPublications). RefreshExalead compares pushed buttons' Text with
        // these same keys to decide which pane to reload, so both places must use the same keys.
        btnAffExaleadServer.ToolTipText = _consoleTextHelper.getText("tbcConfig");
        btnAffExaleadServer.Text = _consoleTextHelper.getText("btnConfig");

        CMenuEntry mnuAffExaleadRuntimes = new CMenuEntry(_consoleTextHelper.getText("mnuAffExaleadRuntimes"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadruns16.ico", _cfgConfig),
                                                new EventHandler(menuExaleadRuntimes_Clicked));
        CToolBarButton btnAffExaleadRuntimes = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadruns24.ico", _cfgConfig),
                                                new EventHandler(menuExaleadRuntimes_Clicked));
        btnAffExaleadRuntimes.ToolTipText = _consoleTextHelper.getText("tbcExaleadRuntimes");
        btnAffExaleadRuntimes.Text = _consoleTextHelper.getText("btnExaleadRuntimes");

        CMenuEntry mnuAffExaleadServices = new CMenuEntry(_consoleTextHelper.getText("mnuAffExaleadServices"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadserv16.ico", _cfgConfig),
                                                new EventHandler(menuExaleadServices_Clicked));
        CToolBarButton btnAffExaleadServices = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadserv24.ico", _cfgConfig),
                                                new EventHandler(menuExaleadServices_Clicked));
        btnAffExaleadServices.ToolTipText = _consoleTextHelper.getText("tbcExaleadServices");
        btnAffExaleadServices.Text = _consoleTextHelper.getText("btnExaleadServices");

        CMenuEntry mnuAffExaleadPublications = new CMenuEntry(_consoleTextHelper.getText("mnuAffExaleadPublications"),
                                                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadlink16.ico", _cfgConfig),
                                                new EventHandler(menuPublications_Clicked));
        CToolBarButton btnAffExaleadPublications = new CToolBarButton((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exaleadlink24.ico", _cfgConfig),
                                                new EventHandler(menuPublications_Clicked));
        btnAffExaleadPublications.ToolTipText = _consoleTextHelper.getText("tbcPublications");
        btnAffExaleadPublications.Text = _consoleTextHelper.getText("btnPublications");

        CMenuEntry mnuSepExaleadSolutions = new CMenuEntry();
        mnuSepExaleadSolutions.Separator = true;

        CToolBarButton btnSepExalead2 = new CToolBarButton();
        btnSepExalead2.Separator = true;


        // With a selection the menu holds nine entries and the module toolbar seven buttons.
        // Refresh and help are then absent from the module toolbar, but they stay on the scope
        // toolbar.
        mnuExalead.Childs = new CMenuEntry[] {mnuNewExaleadMaster, mnuDelExaleadMaster, mnuSepExaleadMaster, mnuAffExaleadServer, mnuAffExaleadRuntimes, mnuAffExaleadServices, mnuAffExaleadPublications, mnuSepExaleadSolutions, mnuRefreshExaleadMaster };
        this.ModuleExalead.ModuleToolBar = new CToolBarButton[] {btnAddExalead,
                                                                      btnDelExalead,
                                                                      btnSepExalead,
                                                                      btnAffExaleadServer,
                                                                      btnAffExaleadRuntimes,
                                                                      btnAffExaleadServices,
                                                                      btnAffExaleadPublications};
      }
      else
      {
        // Without a selection the menu holds four entries and the module toolbar six buttons: add,
        // delete, separator, refresh, separator, help.
        mnuExalead.Childs = new CMenuEntry[] {mnuNewExaleadMaster, mnuDelExaleadMaster, mnuSepExaleadMaster, mnuRefreshExaleadMaster};
        this.ModuleExalead.ModuleToolBar = new CToolBarButton[] {btnAddExalead,
                                                                      btnDelExalead,
                                                                      btnSepExalead,
                                                                      btnRefreshExalead,
                                                                      btnSepHelp,
                                                                      btnHelpExalead};
      }

      // The scope toolbar is the same whether or not an element is selected.
      this.ScopeSmallToolBar = new CToolBarButton[] {btnAddExaleadSmall,
                                                  btnDelExaleadSmall,
                                                  btnSepExalead,
                                                  btnRefreshExalead,
                                                  btnSepHelp,
                                                  btnHelpExalead};
      // The module menu has one root entry, labelled with the module text, under which all the
      // entries above sit.
      this.ModuleExalead.ModuleMenu = new CMenuEntry[] { mnuExalead };
    }

    ///<summary>
    /// Lecture et initialisation du scope pane (élément)
    ///</summary>
    public void createElements()
    {
      // Replaces the whole top level of the tree with one node per server definition. Children
      // added earlier by loadExaleadServer are lost, because the old elements are dropped.
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      IModuleScopeElement elem = getSelectedElement();
      if (elem != null)
      {
        XmlDocument xmlDef = (XmlDocument)elem.Tag;
      }

      // Each value must be an XmlDocument whose root has name and type attributes and label,
      // configpath, comment and servername children. If any of these is missing, the InnerText
      // read throws a NullReferenceException and the tree is left unchanged.
      SortedList exaleadservers = this.ModuleExalead.getExaleadServerList();

      ArrayList elements = new ArrayList();
      SortedList exaleadelements = new SortedList();
      foreach (DictionaryEntry exaleadenum in exaleadservers)
      {
        XmlDocument xmlDef = (XmlDocument)exaleadenum.Value;
        XmlNode xmlDefinition = xmlDef.DocumentElement;
        string exaleadname = xmlDefinition.Attributes["name"].InnerText;
        string exaleadtype = xmlDefinition.Attributes["type"].InnerText;
        string exaleadlbl = xmlDefinition.SelectSingleNode("./label").InnerText;
        string exaleadcfgfile = xmlDefinition.SelectSingleNode("./configpath").InnerText;
        string exaleadcmnt = xmlDefinition.SelectSingleNode("./comment").InnerText;
        // The stored server name is expanded to a full host name for the title only; the stored
        // XML keeps the original value.
        string exaleadserver = Serveur.getFullHostName(xmlDefinition.SelectSingleNode("./servername").InnerText, _cfgConfig);

        Icon btnIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "examaster16.ico", _cfgConfig);
        // For example, name EXA1 with label Prod gives "Prod [ID : EXA1]". With an empty label and
        // server host.x it gives "EXA1 <motOn text> host.x [ID : EXA1]".
        string title = String.Format("[ID : {0}]", exaleadname);
        if ( exaleadlbl != null && exaleadlbl != "")
        {
          title = exaleadlbl + " " + title;
        }
        else
        {
          title = exaleadname + " " + _consoleTextHelper.getText("motOn") + " " + exaleadserver + " " + title;
        }

        CModuleScopeElement exaleadmasterelem = new CModuleScopeElement(title, btnIcon);
        exaleadmasterelem.Select += new CancelEventHandler(elem_Select);
        exaleadmasterelem.DoubleClick += new EventHandler(elem_DoubleClick);
        // The Tag gets its own parsed copy of the definition, so the node and the module's server
        // list do not share one XmlDocument instance.
        XmlDocument xmlDefinition2 = new XmlDocument();
        xmlDefinition2.LoadXml(xmlDef.OuterXml);
        exaleadmasterelem.Tag = xmlDefinition2;
        // SortedList.Add throws ArgumentException on a duplicate key. Two definitions with the
        // same name attribute therefore abort the rebuild before the map and Elements are
        // replaced.
        exaleadelements.Add(exaleadname, exaleadmasterelem);
        elements.Add(exaleadmasterelem);
      }

      //On remplace liste Exalead
      _lstExaleadElements.Clear();
      // The map is swapped only after every definition has been parsed, so a failure in the loop
      // leaves the previous map in place.
      _lstExaleadElements = exaleadelements;

      // Elements follows the enumeration order of the server list, while later rebuilds use the
      // key order of _lstExaleadElements.
      Elements = (CModuleScopeElement[]) elements.ToArray(typeof(CModuleScopeElement));
    }

    ///<summary>
    /// Nouveau Exalead
    ///</summary>
    public void NewExalead(Object sender, EventArgs e)
    {
      // Lets the user pick an installed EXALEAD component through the installation dialog. It then
      // records the component as a server definition, saves it, adds or replaces its tree node,
      // and opens its configuration pane.
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }

      AdxFrmInstallation.InstallationType instType = AdxFrmInstallation.InstallationType.ITEM;
      // Creating this delegate dereferences _exaleadCtrl, so ExaleadCtrl must be set before this
      // handler runs.
      AdxFrmInstallation.GetItemComponentDelegate setFilterForInstallItem = new AdxFrmInstallation.GetItemComponentDelegate(_exaleadCtrl.GetItemComponentDelegate);
      string[] fltVersionArray = new string[] { "EXALEAD" };
      string[] baseCptsOfComponent = new string[] { "MASTER" };
      AdxFrmInstallation adxFrmInst = new AdxFrmInstallation(instType, null, setFilterForInstallItem, fltVersionArray, baseCptsOfComponent, false, true, _cfgConfig);
      if (adxFrmInst.ShowDialog() == DialogResult.OK)
      {
        IAdxComponent adxComp = (IAdxComponent)adxFrmInst.SelectedObject;

        // If a definition with this name already exists, the user is asked Yes/No. No leaves
        // everything unchanged, while Yes overwrites the existing definition and its node.
        if (this.ModuleExalead.getExaleadServerList().Contains(adxComp.Name))
        {
          if (System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errExaleadIdentifiantExist"),
                                                   _consoleTextHelper.getText("titImportExalead"),
                                                   System.Windows.Forms.MessageBoxButtons.YesNo,
                                                   System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.No)
          {
            return;
          }
        }

        string exaleadname = adxComp.Name;
        string exaleadtype = adxComp.Type;
        String exaleadlbl = "";
        String exaleadcfgfile = adxComp.dictionnaryGet("component.exalead.path");
        String exaleadcmnt = "";
        String exaleadserver = Serveur.getFullHostName(adxComp.ServerName, _cfgConfig);

        // Builds a definition with the same shape that createElements reads. Label and comment are
        // empty, so the title uses the name-on-server form. The values are concatenated as they
        // are, so they must not contain XML markup characters, or LoadXml below throws.
        string exaleaddef =
          "<exalead name=\"" + exaleadname + "\" type=\"" + exaleadtype + "\">" +
           "<label>" + exaleadlbl + "</label>" +
           "<comment>" + exaleadcmnt + "</comment>" +
           "<configpath>" + exaleadcfgfile + "</configpath>" +
           "<servername>" + exaleadserver + "</servername>" +
           "</exalead>";

        XmlDocument xmlDef2 = new XmlDocument();
        xmlDef2.LoadXml(exaleaddef);

        // Removing before adding lets the Yes case replace an existing key without an
        // ArgumentException. SortedList.Remove does nothing when the key is absent.
        this.ModuleExalead.getExaleadServerList().Remove(adxComp.Name);
        this.ModuleExalead.getExaleadServerList().Add(adxComp.Name, xmlDef2);

        // The server list is saved before the tree is touched, so the stored list already holds
        // the new definition even if a later step fails.
        this.ModuleExalead.saveExaleads();

        //On enlève le doublon
        _lstExaleadElements.Remove(adxComp.Name);

        string title = String.Format("[ID : {0}]", adxComp.Name);
        if ( exaleadlbl != null && exaleadlbl != "")
        {
          title = exaleadlbl + " " + title;
        }
        else
        {
          title = exaleadname + " " + _consoleTextHelper.getText("motOn") + " " + exaleadserver + " " + title;
        }

        Icon btnIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "examaster16.ico", _cfgConfig);
        CModuleScopeElement exaleadmasterelem = new CModuleScopeElement( title, btnIcon);
        exaleadmasterelem.Select += new CancelEventHandler(elem_Select);
        exaleadmasterelem.DoubleClick += new EventHandler(elem_DoubleClick);
        // As in createElements, the node's Tag is a separate parse of the definition, not the
        // document stored in the server list.
        XmlDocument xmlDef3 = new XmlDocument();
        xmlDef3.LoadXml(xmlDef2.OuterXml);
        exaleadmasterelem.Tag = xmlDef3;
        _lstExaleadElements.Add(adxComp.Name, exaleadmasterelem);

        // The top level is rebuilt from the map values in key order, so the new node takes its
        // sorted place among the others.
        CModuleScopeElement[] allelements = new CModuleScopeElement[_lstExaleadElements.Values.Count];
        _lstExaleadElements.Values.CopyTo(allelements, 0);

        // Behaves like a double-click on the new node: it selects the node, rebuilds the menus for
        // the selected state and loads the server pane. All of this happens before Elements is
        // replaced.
        elem_DoubleClicked(exaleadmasterelem);
        Elements = allelements;
      }
    }

    ///<summary>
    /// Suppression Exalead
    ///</summary>
    public void DelExalead(Object sender, EventArgs e)
    {
      // Removes the selected server from the module list, saves the list, and removes its node
      // from the tree.
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }

      IModuleScopeElement elem = getSelectedElement();
      // Proceeds only when an element is selected and _console.setModulePanel(null) returns true.
      // Because && short-circuits, setModulePanel is not called when nothing is selected.
      if ( elem != null && _console.setModulePanel(null)) {
        XmlDocument xmlDef = (XmlDocument)elem.Tag;
        // The name attribute is the key in the map and is used as the key in the server list.
        // Publication and runtime child nodes carry their server's XML as Tag, so deleting while a
        // child is selected removes that child's parent server.
        string exaleadname = xmlDef.DocumentElement.Attributes["name"].InnerText;

        this.ModuleExalead.getExaleadServerList().Remove(exaleadname);
        this.ModuleExalead.saveExaleads();

        _lstExaleadElements.Remove(exaleadname);

        CModuleScopeElement[] allelements = new CModuleScopeElement[_lstExaleadElements.Values.Count];
        _lstExaleadElements.Values.CopyTo(allelements, 0);

        // The selection is cleared before the elements are replaced, so nothing stays selected
        // that no longer exists in the tree.
        this.SelectedElement = null;
        Elements = allelements;
      }
    }

    ///<summary>
    /// Rafraichir Exalead
    ///</summary>
    public void RefreshExalead(Object sender, EventArgs e)
    {
      // Reloads the server list from the module, rebuilds the top-level nodes, then reloads
      // whichever view pane is shown for the selection.
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      ((ModuleExalead)Module).loadExaleads();
      createElements();
      if (this.SelectedElement != null)
      {
        XmlDocument xmlDef = (XmlDocument)getSelectedElement().Tag;
        IToolBarButton[] btns = this.ModuleExalead.ModuleToolBar;
        // Each pushed button is matched by its Text against the view button resource texts.
        // Buttons with no matching Text, such as separators, refresh and help, do nothing. Several
        // pushed buttons each trigger their own reload, in toolbar order.
        foreach (IToolBarButton btn in btns)
        {
          if (btn.Pushed)
          {
            if (btn.Text == _consoleTextHelper.getText("btnConfig"))
            {
              _exaleadCtrl.loadExaleadServerResultPane(xmlDef);
            }
            else if (btn.Text == _consoleTextHelper.getText("btnExaleadRuntimes"))
            {
              _exaleadCtrl.loadExaleadRuntimesResultPane(xmlDef);
            }
            else if (btn.Text == _consoleTextHelper.getText("btnExaleadServices"))
            {
              _exaleadCtrl.loadExaleadServicesResultPane(xmlDef);
            }
            else if (btn.Text == _consoleTextHelper.getText("btnPublications"))
            {
              _exaleadCtrl.loadExaleadPublicationsResultPane(xmlDef);
            }
          }
        }
      }
    }

    ///<summary>
    /// Aide
    ///</summary>
    public void HelpExalead(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      // If the help resource cannot be obtained, nothing is shown.
      HelpObject hlp = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);

      if (hlp != null)
      {
        // A new Button created just for this call is passed as the control argument of
        // ShowHelpTopic, together with a fixed topic path inside the help file.
        Button btnHelpStaticExalead = new Button();
        hlp.ShowHelpTopic(btnHelpStaticExalead, "CONSOLE/SRVEXALEAD.htm");
      }
    }


    /// <summary>
    /// This and the three view handlers below do nothing when no element is selected. They pass the
    /// selected node's Tag, which is the server XML for top-level and child nodes alike.
    /// </summary>
    private void menuExaleadServer_Clicked(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if (getSelectedElement() != null)
      {
        XmlDocument xmlDef = (XmlDocument)getSelectedElement().Tag;
        _exaleadCtrl.loadExaleadServerResultPane(xmlDef);
      }
    }

    ///<summary>
    /// On affiche l'éxécution d'une instance Exalead
    ///</summary>
    private void menuExaleadRuntimes_Clicked(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if (getSelectedElement() != null)
      {
        XmlDocument xmlDef = (XmlDocument)getSelectedElement().Tag;
        _exaleadCtrl.loadExaleadRuntimesResultPane(xmlDef);
      }
    }

    ///<summary>
    /// On affiche les services Exalead
    ///</summary>
    private void menuExaleadServices_Clicked(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if (getSelectedElement() != null)
      {
        XmlDocument xmlDef = (XmlDocument)getSelectedElement().Tag;
        _exaleadCtrl.loadExaleadServicesResultPane(xmlDef);
      }
    }

    ///<summary>
    /// On affiche les publications Exalead
    ///</summary>
    private void menuPublications_Clicked(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if (getSelectedElement() != null)
      {
        XmlDocument xmlDef = (XmlDocument)getSelectedElement().Tag;
        _exaleadCtrl.loadExaleadPublicationsResultPane(xmlDef);
      }
    }

    /// <summary>
    /// Handlers for top-level server nodes. Selecting a node records it and rebuilds the menus,
    /// while double-clicking also opens the server configuration pane.
    /// </summary>
    private void elem_DoubleClick(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      elem_DoubleClicked((IModuleScopeElement)sender);
    }
    private void elem_DoubleClicked(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }
      elem_Selectionned(pElem);
      _exaleadCtrl.loadExaleadServerResultPane((XmlDocument)pElem.Tag);
    }
    private void elem_Select(Object sender, CancelEventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      // The CancelEventArgs is never set, so selection is never cancelled here.
      elem_Selectionned((IModuleScopeElement)sender);
    }
    private void elem_Selectionned(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }
      this.SelectedElement = pElem;
      initMenu();
    }


    /// <summary>
    /// Handlers for publication child nodes. A double-click selects the node and opens the
    /// publications pane for the parent server's XML.
    /// </summary>
    private void elemFold_DoubleClick(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      elemFold_DoubleClicked((IModuleScopeElement)sender);
    }
    private void elemFold_DoubleClicked(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }
      elem_Selectionned(pElem);
      _exaleadCtrl.loadExaleadPublicationsResultPane((XmlDocument)pElem.Tag);
    }
    private void elemFold_Select(Object sender, CancelEventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      elemFold_Selectionned((IModuleScopeElement)sender);
    }
    private void elemFold_Selectionned(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }

      this.SelectedElement = pElem;
      initMenu();
    }


    /// <summary>
    /// Handlers for runtime child nodes. A double-click selects the node and opens the runtimes
    /// pane for the parent server's XML.
    /// </summary>
    private void elemRuns_DoubleClick(Object sender, EventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      elemRuns_DoubleClicked((IModuleScopeElement)sender);
    }
    private void elemRuns_DoubleClicked(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }

      elem_Selectionned(pElem);
      _exaleadCtrl.loadExaleadRuntimesResultPane((XmlDocument)pElem.Tag);
    }
    private void elemRuns_Select(Object sender, CancelEventArgs e)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      elemRuns_Selectionned((IModuleScopeElement)sender);
    }
    private void elemRuns_Selectionned(IModuleScopeElement pElem)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pElem=\"" + pElem + "\"]" );
      }

      this.SelectedElement = pElem;
      initMenu();
    }

    /// <summary>
    /// Returns false only when _exaleadCtrl.loadExalead rejects the definition; every other path
    /// returns true, including failures to load the server or to connect. On a successful
    /// connection it adds the publications as children first, then appends the runtime modules,
    /// under the node found in _lstExaleadElements.
    /// </summary>
    public bool loadExaleadServer(XmlDocument pxmlExaleadServer)
    {
      if ( log.IsInfoEnabled ) {
        log.Info( MethodBase.GetCurrentMethod().Name );
      }
      if ( log.IsDebugEnabled ) {
        log.Debug( "[pxmlExaleadServer=\"" + pxmlExaleadServer + "\"]" );
      }

      if (_exaleadCtrl.loadExalead(pxmlExaleadServer))
      {
        // The raw servername value is passed to ServeurProvider, not the full host name used in
        // titles.
        string exaleadnameserver = pxmlExaleadServer.DocumentElement.SelectSingleNode("./servername").InnerText;
        Serveur server = ServeurProvider.getServeur(exaleadnameserver, _cfgConfig);
        if (_exaleadCtrl.chargeServeur(server, _cfgConfig))
        {
          SadFsq adxserverpull = new SadFsq(server, _cfgConfig);

          string response;
          response = adxserverpull.connect();
          // All the steps below, including close and closeAlert at the end, run only when connect
          // returns CST_RESPONSE_OK.
          if (response == AdxServeur.CST_RESPONSE_OK)
          {
            this.Console.FastDialog.alert( IConsoleAlertIcon.Wait, _consoleTextHelper.getText("msgLoadExaleadPubs"));

            //3. RECUPERATION DES PUBLICATIONS

            string datafile = pxmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText;
            // The module/exalead.files.datapath child must exist, or a NullReferenceException
            // escapes this method. The publish file name is appended with the UNIX or Win32
            // separator, depending on the remote platform.
            if (adxserverpull.PlateForm == ConfigCST.CST_UNIX) datafile = datafile + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;
            else datafile = datafile + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_PUBLISH_FILENAME;

            // If the publications file is missing, this step is skipped without a message and the
            // runtimes step still runs.
            if(adxserverpull.isFileExist(datafile) == AdxServeur.CST_RESPONSE_OK)
            {
              byte[] publisdata = null;

              // On a download error the alert is closed and a message box is shown. The runtimes
              // step below then opens a new wait alert.
              response = adxserverpull.getFile( datafile, out publisdata );
              if( response != AdxServeur.CST_RESPONSE_OK )
              {
                this.Console.StatusText = _consoleTextHelper.getText("errGetExaleadPubs");
                this.Console.FastDialog.closeAlert();
                System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errGetExaleadPubs")+"\r\n"+response,
                                                      _consoleTextHelper.getText("titGetExaleadPubs"),
                                                      System.Windows.Forms.MessageBoxButtons.OK,
                                                      System.Windows.Forms.MessageBoxIcon.Error);
              }
              else
              {
                try
                {

                  XmlDocument xmlResp = new XmlDocument();
                  // The downloaded bytes are decoded by StreamReader's default UTF-8 reading,
                  // which also honours a byte order mark.
                  StreamReader streamRead = new StreamReader(new MemoryStream(publisdata));
                  string xmlstr = streamRead.ReadToEnd();
                  streamRead.Close();
                  xmlResp.LoadXml(xmlstr);

                  // Each /solutions/solution element becomes one child node, in document order.
                  XmlNodeList solutionListXml = xmlResp.SelectNodes("/solutions/solution");
                  // The node is looked up by the name attribute in the map built by createElements
                  // or NewExalead. If the server was never added to the tree, exaleadelem is null and
                  // the exception is caught below.
                  CModuleScopeElement exaleadelem = (CModuleScopeElement)_lstExaleadElements[pxmlExaleadServer.DocumentElement.Attributes["name"].InnerText];
                  if(solutionListXml.Count >0)
                  {
                    CAdxSolutionList lstAdxSolution = ModuleCtrl.getSolutionListDelegate();
                    ArrayList lstChildElements = new ArrayList();

                    foreach (XmlNode solutionXml in solutionListXml)
                    {
                      XmlDocument xmlsolution = new XmlDocument();
                      xmlsolution.LoadXml(solutionXml.OuterXml);
                      // Each solution element must carry a type attribute; the factory builds the
                      // matching solution object, which then reads the full element.
                      IAdxSolution adxSolution = CAdxSolutionFactory.getAdxSolutionFromType( solutionXml.Attributes["type"].InnerText, true, _cfgConfig);
                      adxSolution.fromXmlDef(xmlsolution);

                      // For example, solution S1 labelled Sales gives "Sales [ID : S1]", and
                      // without a label just "[ID : S1]".
                      string title = String.Format("[ID : {0}]", adxSolution.Name);
                      if ( adxSolution.Label != null && adxSolution.Label != "")
                      {
                        title = adxSolution.Label + " " + title;
                      }
                      CModuleScopeElement solutionelem = new CModuleScopeElement(title);
                      solutionelem.Select += new CancelEventHandler(elemFold_Select);
                      solutionelem.DoubleClick += new EventHandler(elemFold_DoubleClick);
                      // The child's Tag is the whole server definition, not the solution XML, so
                      // the child handlers open panes for the server.
                      solutionelem.Tag = pxmlExaleadServer;
                      // The product icon is used only when the console's own solution list has
                      // this name on the same server. Otherwise the appliverrou16 icon is used.
                      if (lstAdxSolution.Contains(adxSolution.Name) && ((IAdxSolution)lstAdxSolution[adxSolution.Name]).Server == adxSolution.Server)
                      {
                        solutionelem.ElementIcon = ModuleCtrl.getProductIcon(adxSolution.Type, true, _cfgConfig);
                      }
                      else
                      {
                        solutionelem.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "appliverrou16.ico", _cfgConfig);
                      }

                      lstChildElements.Add(solutionelem);
                    }
                    // Publication children replace any children the node had, and runtime children
                    // are appended to them afterwards.
                    exaleadelem.Childs = (CModuleScopeElement[])lstChildElements.ToArray(typeof(CModuleScopeElement));
                    exaleadelem.Expanded = true;

                    CModuleScopeElement[] allelements = new CModuleScopeElement[_lstExaleadElements.Values.Count];
                    _lstExaleadElements.Values.CopyTo(allelements, 0);

                    this.SelectedElement = exaleadelem;
                    Elements = allelements;

                    this.SelectedElement = exaleadelem;
                  }
                  else
                  {
                    // With no solutions the children are cleared, so the runtime step starts from
                    // an empty list.
                    exaleadelem.Childs = null;
                    this.SelectedElement = exaleadelem;
                    // On reste sur le root
                    ArrayList lstChildElements = new ArrayList(_lstExaleadElements.Values);
                    Elements = (CModuleScopeElement[])lstChildElements.ToArray(typeof(CModuleScopeElement));
                  }
                }
                catch (Exception e)
                {
                  // Catches parse errors and a missing parent node, reports them, and goes on to
                  // the runtimes step.
                  this.Console.FastDialog.closeAlert();
                  this.Console.StatusText = _consoleTextHelper.getText("errLoadExaleadPubs");
                  System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadExaleadPubs")+"\r\n"+e.Message,
                                                      _consoleTextHelper.getText("titGetExaleadPubs"),
                                                      System.Windows.Forms.MessageBoxButtons.OK,
                                                      System.Windows.Forms.MessageBoxIcon.Error);
                }
              }
            }

            //4. RECUPERATION DE L'EXECUTION EXALEAD

            this.Console.FastDialog.alert( IConsoleAlertIcon.Wait, _consoleTextHelper.getText("msgLoadExaleadRuntimes"));
            // The runtimes file is read from the same datapath directory as the publications file.
            string rundatafile = pxmlExaleadServer.DocumentElement.SelectSingleNode("./module/exalead.files.datapath").InnerText;
            if (adxserverpull.PlateForm == ConfigCST.CST_UNIX) rundatafile = rundatafile + ConfigCST.CST_UNIX_SEP + ExaleadCtrl.CST_RUNTIMES_FILENAME;
            else rundatafile = rundatafile + ConfigCST.CST_WIN32_SEP + ExaleadCtrl.CST_RUNTIMES_FILENAME;

            if(adxserverpull.isFileExist(rundatafile) == AdxServeur.CST_RESPONSE_OK)
            {
              byte[] rundata = null;
              response = adxserverpull.getFile(rundatafile, out rundata);

              if( response != AdxServeur.CST_RESPONSE_OK )
              {
                this.Console.StatusText = _consoleTextHelper.getText("errGetExaleadRuns");
                this.Console.FastDialog.closeAlert();
                System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errGetExaleadRuns")+"\r\n"+response,
                                                      _consoleTextHelper.getText("titGetExaleadRuns"),
                                                      System.Windows.Forms.MessageBoxButtons.OK,
                                                      System.Windows.Forms.MessageBoxIcon.Error);
              }
              else
              {
                try
                {

                  XmlDocument xmlResp = new XmlDocument();
                  StreamReader streamRead = new StreamReader(new MemoryStream(rundata));
                  string xmlstr = streamRead.ReadToEnd();
                  streamRead.Close();
                  xmlResp.LoadXml(xmlstr);

                  // Each /runtimes/module element becomes one child node, appended after the
                  // publication children.
                  XmlNodeList updateListXml = xmlResp.SelectNodes("/runtimes/module");
                  CModuleScopeElement exaleadelem = (CModuleScopeElement)_lstExaleadElements[pxmlExaleadServer.DocumentElement.Attributes["name"].InnerText];
                  if(updateListXml.Count >0)
                  {
                    ArrayList lstChildElements = new ArrayList();
                    if ( exaleadelem.Childs != null ) {
                      lstChildElements.AddRange(exaleadelem.Childs);
                    }

                    foreach (XmlNode updateInstXml in updateListXml)
                    {
                      XmlDocument xmlproduct = new XmlDocument();
                      xmlproduct.LoadXml(updateInstXml.OuterXml);
                      // Every runtime entry is built as an EXALEAD component and then filled from
                      // its XML; its Type decides the title and the icon.
                      IAdxComponent adxComposant = CAdxComponentFactory.getAdxComponentFromType("EXALEAD", true, _cfgConfig);
                      adxComposant.fromXml(xmlproduct);

                      string componentTitle = ModuleCtrl.getComponentTitle("EXALEAD", adxComposant.Type, adxComposant.ServerName, _cfgConfig);
                      string title = componentTitle + String.Format(" [ID : {0}]", adxComposant.Name);

                      CModuleScopeElement updateelem = new CModuleScopeElement(title);
                      updateelem.Select += new CancelEventHandler(elemRuns_Select);
                      updateelem.DoubleClick += new EventHandler(elemRuns_DoubleClick);
                      updateelem.Tag = pxmlExaleadServer;
                      // SEARCH components get the search icon, and every other type gets the build
                      // icon.
                      if (adxComposant.Type == "SEARCH")
                      {
                        updateelem.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exasearch16.ico", _cfgConfig);
                      }
                      else
                      {
                        updateelem.ElementIcon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exabuild16.ico", _cfgConfig);
                      }

                      lstChildElements.Add(updateelem);
                    }
                    exaleadelem.Childs = (CModuleScopeElement[])lstChildElements.ToArray(typeof(CModuleScopeElement));
                    exaleadelem.Expanded = true;

                    CModuleScopeElement[] allelements = new CModuleScopeElement[_lstExaleadElements.Values.Count];
                    _lstExaleadElements.Values.CopyTo(allelements, 0);

                    this.SelectedElement = exaleadelem;
                    Elements = allelements;

                    this.SelectedElement = exaleadelem;
                  }
                  else
                  {
                    // A runtimes file with no module entries adds no child: the publication
                    // children set just before stay.
                    this.SelectedElement = exaleadelem;
                    // On reste sur le root
                    ArrayList lstChildElements = new ArrayList(_lstExaleadElements.Values);
                    Elements = (CModuleScopeElement[])lstChildElements.ToArray(typeof(CModuleScopeElement));
                  }
                }
                catch (Exception e)
                {
                  this.Console.FastDialog.closeAlert();
                  // Runtime parse failures are reported with the same message and title keys as
                  // publication failures.
                  this.Console.StatusText = _consoleTextHelper.getText("errLoadExaleadPubs");
                  System.Windows.Forms.MessageBox.Show(_consoleTextHelper.getText("errLoadExaleadPubs")+"\r\n"+e.Message,
                                                      _consoleTextHelper.getText("titGetExaleadPubs"),
                                                      System.Windows.Forms.MessageBoxButtons.OK,
                                                      System.Windows.Forms.MessageBoxIcon.Error);
                }
              }
            }

            // The connection is closed and the wait alert dismissed only after both download steps
            // are done.
            adxserverpull.close();
            this.Console.FastDialog.closeAlert();
          }
        }
      }
      else
      {
        // Only a rejected definition gives false; the tree is left untouched in that case.
        return false;
      }
      return true;
    }
  }
}
