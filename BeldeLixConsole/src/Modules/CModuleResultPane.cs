/*
 * Default result pane for a module. load and release report success and do nothing else, launch
 * raises the Launch event, and the Control shown to the console is only stored and returned.
 * Subclasses override the virtual members. The Load and Release events fire only if a subclass
 * calls OnLoad or OnRelease, since nothing in this class does.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;


namespace BeldeLix.Console.Modules {
  /// <summary>
  /// Base class for implementing Result Pane
  /// </summary>
  public class CModuleResultPane : IModuleResultPane {

    private System.Windows.Forms.Control _pane;

    public CModuleResultPane() {
    }

    public virtual bool release() {
      return true;
    }

    public virtual bool load() {
      return true;
    }

    public virtual void launch() {
      this.OnLaunch(EventArgs.Empty);
    }

    // actions are the menus/toolbars to show on the action pane
    // not used for now
    public virtual IMenuEntry[] ActionMenu {
      get { return null; }
      // The setter discards the value, so the getter stays null.
      set { }
    }

    public virtual IToolBarButton[] ActionToolBar {
      get { return null; }
      set { }
    }

    public virtual System.Windows.Forms.Control ResultPane {
      get { return _pane; }
      set { _pane = value; }
    }

    protected virtual void OnRelease(CancelEventArgs e) {
      if (this.Release != null) {
        this.Release(this, e);
      }
    }

    protected virtual void OnLoad(CancelEventArgs e) {
      if (this.Load != null) {
        this.Load(this, e);
      }
    }

    protected virtual void OnLaunch(EventArgs e) {
      if (this.Launch != null) {
        this.Launch(this, e);
      }
    }
    
    public event CancelEventHandler Release;
    public event CancelEventHandler Load;
    public event EventHandler Launch;


  }
}
