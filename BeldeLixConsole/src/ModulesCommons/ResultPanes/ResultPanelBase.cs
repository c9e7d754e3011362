/*
 * Provides a WinForms user control that module result panels derive from, holding the config, text
 * and trace helpers and the module's scope pane, over a title band docked above a body that fills
 * the rest. The load, launch and release hooks default to success with no work. Refreshing runs
 * load and then launch only if load succeeds.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.ModulesCommons.ResultPanes
{
	/// <summary>
	/// Base of the modules' result panels: a title band (panel1: icoSol, label1 title, label2
	/// subtitle, label3 caption) over the body (panel2). Derived panels fill _actionMenu and
	/// _actionToolBar in the construct methods, which the console calls through ActionMenu and
	/// ActionToolBar each time the panel is shown.
	/// </summary>
	public class ResultPanelBase : UserControl, IModuleResultPane
	{
		protected Config _cfgConfig;
		protected IText _txtHelper;
		protected ITrace _traceHelper;
		protected bool _bHasModif = false;
		protected IMenuEntry[] _actionMenu;
		protected IToolBarButton[] _actionToolBar;
		protected IModuleScopePane _scopePane;

		protected System.Windows.Forms.Panel panel1;
		protected System.Windows.Forms.Panel panel2;
		protected System.Windows.Forms.PictureBox icoSol;
		protected System.Windows.Forms.Label label1;
		protected System.Windows.Forms.Label label2;
		protected System.Windows.Forms.Label label3;

		public ResultPanelBase()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Chains to the parameterless constructor so the child controls exist before the helpers
		/// are set; pModule and pConfig must not be null, since both are dereferenced here.
		/// </summary>
		public ResultPanelBase(IModule pModule, Config pConfig) : this()
		{
			_cfgConfig = pConfig;
			_txtHelper = RessourceHelper.getText(pConfig);
			_traceHelper = pConfig.MODULETRACE;
			_scopePane = pModule.ModuleScopePane;
		}

		private void InitializeComponent()
		{
			this.panel1 = new System.Windows.Forms.Panel();
			this.panel2 = new System.Windows.Forms.Panel();
			this.icoSol = new System.Windows.Forms.PictureBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.SystemColors.ControlDark;
			this.panel1.Controls.Add(this.label3);
			this.panel1.Controls.Add(this.label2);
			this.panel1.Controls.Add(this.label1);
			this.panel1.Controls.Add(this.icoSol);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(600, 64);
			this.panel1.TabIndex = 0;
			// 
			// icoSol
			// 
			this.icoSol.Location = new System.Drawing.Point(16, 16);
			this.icoSol.Name = "icoSol";
			this.icoSol.Size = new System.Drawing.Size(32, 32);
			this.icoSol.TabStop = false;
			// 
			// label1
			// 
			this.label1.Font = new System.Drawing.Font("Tahoma", 14.25F);
			this.label1.ForeColor = System.Drawing.Color.White;
			this.label1.Location = new System.Drawing.Point(60, 8);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(350, 26);
			this.label1.Text = "";
			// 
			// label2
			// 
			this.label2.ForeColor = System.Drawing.Color.White;
			this.label2.Location = new System.Drawing.Point(62, 38);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(350, 18);
			this.label2.Text = "";
			// 
			// label3
			// 
			this.label3.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
			this.label3.ForeColor = System.Drawing.Color.White;
			this.label3.Location = new System.Drawing.Point(420, 8);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(172, 18);
			this.label3.Text = "";
			this.label3.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// panel2
			// 
			this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel2.Name = "panel2";
			this.panel2.TabIndex = 1;
			// 
			// ResultPanelBase
			// 
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.Dock = System.Windows.Forms.DockStyle.Fill;
			this.Name = "ResultPanelBase";
			this.Size = new System.Drawing.Size(600, 400);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		#region IModuleResultPane

		public virtual bool load()
		{
			return true;
		}

		public virtual void launch()
		{
		}

		/// <summary>
		/// Returning false keeps the panel shown.
		/// </summary>
		public virtual bool release()
		{
			return true;
		}

		public virtual IMenuEntry[] ActionMenu
		{
			get
			{
				// Runs before each return, so the caller gets whatever the override last assigned;
				// with no override the field stays null.
				constructActionMenu();
				return _actionMenu;
			}
		}

		public virtual IToolBarButton[] ActionToolBar
		{
			get
			{
				// Same pattern as ActionMenu, for the toolbar buttons.
				contructActionToolBar();
				return _actionToolBar;
			}
		}

		public virtual Control ResultPane
		{
			get { return this; }
		}

		#endregion

		protected virtual void constructActionMenu()
		{
		}

		protected virtual void contructActionToolBar()
		{
		}

		/// <summary>
		/// Reloads the panel.
		/// </summary>
		protected virtual void refresh_ButtonClick(object sender, EventArgs e)
		{
			// When load returns false, launch is skipped and the panel keeps its current content.
			if (load())
			{
				launch();
			}
		}
	}
}
