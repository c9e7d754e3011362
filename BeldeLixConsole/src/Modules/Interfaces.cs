/*
 * Contracts between the console host and its plug-in modules. A module exposes its icon, position,
 * name, menus, toolbar and a scope pane. It is driven through moduleInit, moduleLoad, moduleUnload
 * and moduleTerminate, with init receiving the IConsole it will talk to. The scope pane presents
 * IModuleScopeElement items linked by Parent and Childs, and is handed its hosting container in
 * scopePaneInit. The result pane supplies a Control, and IConsole takes such panes through
 * setModulePanel. IConsole also gives modules a status text, an alert dialog and a network
 * activity monitor.
 */
#region using

using System;
using System.Drawing;

#endregion

namespace BeldeLix.Console.Modules {
#region IModuleScopeElement
  public interface IModuleScopeElement {
    IModuleScopeElement Parent { get; }
    IModuleScopeElement[] Childs { get; }
    Icon ElementIcon { get; }
    string ElementText { get; }
    bool Expanded { get; }
    Object Tag { get; set; }

    bool moduleScopeElementCollapse();
    bool moduleScopeElementExpand();
    bool moduleScopeElementSelect();
    void moduleScopeElementUnSelected();
    void moduleScopeElementDoubleClick();
  }
#endregion

#region IModuleScopePane
  public interface IModuleScopePane {
    // set in inherited CModuleScopePane
    IModuleScopeElement[] Elements { get; set; }
    /// <summary>
    /// CModuleScopePane forwards both of these setters to the container recorded in scopePaneInit.
    /// </summary>
    IToolBarButton[] ScopeSmallToolBar { get; set; }

    // functions called in various times during life cycle
    bool scopePaneInit(IModuleScopePane pScopePaneContainer);
    bool scopePaneLoad();
    bool scopePaneUnload();
    bool scopePaneTerminate();

    // selected node
    IModuleScopeElement SelectedElement { get; set; }

    // scope container console where scope is hosted
    IConsole Console { get; set; }
    
  }
#endregion

#region IModuleResultPane
  public interface IModuleResultPane {

    bool release(); // called when application shuts down
    
    bool load();
    
    void launch();
    
    // functions used when module result panel shows up
    IMenuEntry[] ActionMenu { get; }
    /// <summary>
    /// Get-only here; CModuleResultPane adds setters that discard the value.
    /// </summary>
    IToolBarButton[] ActionToolBar { get; }
    System.Windows.Forms.Control ResultPane { get; }
  }
#endregion

#region IConsoleNetActivityMonitor
  public interface IConsoleNetActivityMonitor {
  	void showMonitor(string pstrMessage);
    void hideMonitor();
  }
#endregion

#region IConsoleAlert
  /// <summary>
  /// Chooses the icon passed to IConsoleAlert.alert along with its message.
  /// </summary>
  public enum  IConsoleAlertIcon {Error, Info, Warning, Wait};

  public interface IConsoleAlert {
  	void alert(IConsoleAlertIcon pIcon, string pstrMessage);
  	void closeAlert();
  }
#endregion

#region IConsole
  public interface IConsole {
    /// <summary>
    /// StatusText, ModuleMenu and ModuleToolBar are set-only, so modules push values to the console
    /// and cannot read them back through this interface.
    /// </summary>
    string StatusText { set; }
    
    IConsoleAlert FastDialog { get; }
    IConsoleNetActivityMonitor NetMonitor { get; }
    
    IMenuEntry[] ModuleMenu { set; }
    IToolBarButton[] ModuleToolBar { set; }
    
    bool setModulePanel(IModuleResultPane pModuleResult);
    bool unloadModulePanel();
  }
#endregion

#region ToolbarButton
  public interface IToolBarButton {

    // NOTE : set/get function via reflection: must be in interface
    // even if not used :

    bool Enabled { set;get; }
    bool Pushed { set;get; }
    string ToolTipText { set;get; }
    string Text { set;get; }
    Icon Icon { set;get; }
    System.Windows.Forms.ToolBarButtonStyle Style { set;get; }

    void Click();

    bool isSeparator();
  }
#endregion

#region MenuEntry
  public interface IMenuEntry {
    IMenuEntry Parent { get; }
    IMenuEntry[] Childs { get; }
    Icon MenuEntryIcon { get; }
    bool Checked { set;get; }
    bool Enabled { set;get; }
    string Text { get; }
    bool isSeparator();
    void Click();
  }
#endregion

#region IModule
  public interface IModule {
    Icon ModuleIcon { get; }
    int Position { get; }
    string ModuleName { get; }
    string ModuleText { get; }
    IMenuEntry[] ModuleMenu { get; }
    IToolBarButton[] ModuleToolBar { get; }
    IModuleScopePane ModuleScopePane { get; }
    // Init, Load, Unload, Terminate
    bool moduleInit(IConsole pConsole);
    bool moduleLoad();
    bool moduleUnload();
    bool moduleTerminate();

    void moduleAbout();
  }
#endregion
}
