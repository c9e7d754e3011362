/*
 * Base scope pane that mirrors its state into a container pane. scopePaneInit must run first to
 * record the container. After that, setting Elements or ScopeSmallToolBar also pushes the value to
 * the container, and SelectedElement is read from and written to the container. Before init,
 * values are only kept locally and selection writes are dropped. scopePaneLoad fetches the Config
 * named after the module once, so Module must be set before it runs.
 */
using System;
using System.Windows;

using BeldeLix.Console.Modules;

using BeldeLix.Console.Resources.Configuration;


namespace BeldeLix.Console.Modules {
  /// <summary>
  /// Base class for implementing Scope Pane
  /// </summary>
  public class CModuleScopePane : IModuleScopePane {
    protected IModuleScopeElement[]    _moduleElements;
    protected IModuleScopeElement      _selectedElement;
    protected IToolBarButton[]      _toolBarbuttons;
    protected IModuleScopePane         _scopeContainer;
    protected IModule                  _module;
    protected IConsole                 _console;

    private Config _moduleConfig;
    
    public CModuleScopePane() {
    }

    public virtual IModule Module {
      get { return _module; }
      set { _module = value; }
    }


    public virtual IConsole Console {
      get { return _console; }
      set { _console = value; }
    }

    public virtual IModuleScopeElement SelectedElement {
      get {
        return this.getSelectedElement();
      }
      set {
        if (_scopeContainer != null) {
          _scopeContainer.SelectedElement = value;
        }
      }
    }

    public virtual IModuleScopeElement[] Elements { 
      get { 
        return _moduleElements; 
      }
      set {
        _moduleElements = value;
        if (_scopeContainer != null) {
          _scopeContainer.Elements = this.Elements;
        }
      }
    }


    public virtual bool scopePaneInit(IModuleScopePane pScopePaneContainer) {
      _scopeContainer = pScopePaneContainer;
      return true;
    }

    public virtual bool scopePaneLoad() {
      
      if (_moduleConfig == null) {
        // Runs only while no config is cached, so later loads reuse the first one; a null Module
        // throws here.
        _moduleConfig = Config.getConfig(_module.ModuleName);
      }
      
      return true;
    }

    public virtual bool scopePaneUnload() {
      return true;
    }

    public virtual bool scopePaneTerminate() {
      return true;
    }

    /// <summary>
    /// Without a container, the cached _selectedElement is returned unchanged, which is null unless
    /// a subclass assigned it.
    /// </summary>
    public virtual IModuleScopeElement getSelectedElement() {
      if (_scopeContainer != null) {
        _selectedElement = _scopeContainer.SelectedElement;
      }
      return _selectedElement;
    }

    public virtual IToolBarButton[] ScopeSmallToolBar {
      get { return _toolBarbuttons; }
      set {
        _toolBarbuttons = value;
        if (_scopeContainer != null) {
        	_scopeContainer.ScopeSmallToolBar = _toolBarbuttons;
        }
      }
    }
  }
}
