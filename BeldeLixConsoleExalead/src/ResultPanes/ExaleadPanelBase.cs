/*
 * Base result pane for the Exalead module. The parameterized constructor stores the module, the
 * server XML document and the controller reached through the module's scope pane. It then sets an
 * icon and two labels from that XML and asks the controller to update the menu and toolbar for
 * ScreenType. release asks the user for confirmation only when _bHasModif is set.
 */
#region System
using System;
using System.ComponentModel;
#endregion

#region System.Drawing
using System.Drawing;
#endregion

#region System.Reflection
using System.Reflection;
#endregion

#region System.Windows.Forms
using System.Windows.Forms;
#endregion

#region System.Xml
using System.Xml;
#endregion

#region log4net
using log4net;
#endregion

#region CommonControls
#endregion

#region ConsoleModulesCommons
using BeldeLix.Console.Modules;
using BeldeLix.Console.ModulesCommons.ResultPanes;
#endregion

#region ConsoleModulesDll
#endregion

#region ConsoleRessourcesDll
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
#endregion

namespace BeldeLix.Console.Exalead.ResultPanes
{
  public class ExaleadPanelBase : ResultPanelBase
  {
    // Création du log
    private readonly static ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    /// <summary>
    /// Server description. The constructor requires its root to carry a "name" attribute and a
    /// module/component.exalead.version child, because it reads both without checking for null.
    /// </summary>
    protected System.Xml.XmlDocument _xmlExaleadServer = null;

    protected ModuleExalead _modExalead = null;

    protected ExaleadScopePane _exaleadScopePane = null;

    protected ExaleadCtrl _exaleadCtrl = null;

    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    /// <summary>
    /// Methode ExaleadPanelBase
    /// </summary>
    public ExaleadPanelBase()
    {
      InitializeComponent();
    }

    /// <summary>
    /// Methode ExaleadPanelBase
    /// </summary>
    public ExaleadPanelBase(ModuleExalead pmodExalead, XmlDocument pxmlExalead, Config pConfig)
      : base(pmodExalead, pConfig)
    {
      //***** Log
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);
      if (log.IsDebugEnabled) log.Debug("[pmodExalead=\"" + pmodExalead
        + "\",pxmlExalead=\"" + pxmlExalead
        + "\",pConfig=\"" + pConfig + "\"]");

      _xmlExaleadServer = pxmlExalead;
      _modExalead = pmodExalead;
      // The module's scope pane must be an ExaleadScopePane, otherwise this cast throws
      // InvalidCastException.
      _exaleadScopePane = (ExaleadScopePane)_modExalead.ModuleScopePane;
      _exaleadCtrl = _exaleadScopePane.ExaleadCtrl;

      InitializeComponent();

      // Layout is suspended while the icon and labels change and resumed afterwards, so layout
      // runs once.
      this.SuspendLayout();

      this.icoSol.Image = ((System.Drawing.Icon)RessourceHelper.getResource(ResourceTypes.ICON, "exalead.ico", this._cfgConfig)).ToBitmap();
      // label1 shows the server name taken from the root element's "name" attribute.
      this.label1.Text = this._xmlExaleadServer.DocumentElement.Attributes["name"].InnerText;

      // The XPath is relative to the root element, so the version node must be a direct module
      // child of it.
      this.label2.Text = this._xmlExaleadServer.DocumentElement.SelectSingleNode("./module/component.exalead.version").InnerText;

      this.ResumeLayout();

      // Permet de forcer le rafraichissement du contrôle
      this.Invalidate(true);

      // Uses the virtual ScreenType, so a derived pane that overrides it gets its own menu and
      // toolbar state.
      this._exaleadCtrl.updateModuleMenuAndToolBar(this.ScreenType);
    }

    /// <summary>
    /// Methode Dispose
    /// </summary>
    /// <param name="disposing"></param>
    protected override void Dispose(bool disposing)
    {
      // Designer components are released only on explicit disposal, not on the finalizer path.
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Methode InitializeComponent
    /// </summary>
    private void InitializeComponent()
    {
    }

    /// <summary>
    /// Methode ModuleExalead
    /// </summary>
    public virtual ModuleExalead ModuleExalead
    {
      get
      {
        return this._modExalead;
      }

      set
      {
        this._modExalead = value;
      }
    } // Fin de la méthode ModuleExalead

    /// <summary>
    /// Methode ScreenType
    /// </summary>
    protected virtual ExaleadScreenType ScreenType
    {
      get
      {
        // Default screen type used for menu and toolbar updates.
        return ExaleadScreenType.EXALEAD;
      }
    } // Fin de la méthode ScreenType

    /// <summary>
    /// Methode release
    /// </summary>
    public override Boolean release()
    {
      //***** Log
      if (log.IsInfoEnabled) log.Info(MethodBase.GetCurrentMethod().Name);

      if (this._bHasModif)
      {
        // Answering Yes abandons the pending modifications and lets the pane be released.
        if (MessageBox.Show(this._txtHelper.getText("msgConfirmAsk"), this._txtHelper.getText("titConfirmAsk"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
        {
          return true;
        }
        else
        {
          // Answering No restores the menu and toolbar for this screen and refuses release.
          this._exaleadCtrl.updateModuleMenuAndToolBar(this.ScreenType);
          return false;
        }
      }
      else
      {
        // With no pending modifications, release proceeds without asking.
        return true;
      }
    } // Fin de la méthode release
  }
}
