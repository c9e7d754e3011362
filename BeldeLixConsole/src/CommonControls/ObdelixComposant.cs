/*
 * Shows the parameters of one component, read from an XML document, as a list with an optional
 * category tree, a status toolbar, an info panel and a tooltip strip, and lets the user edit a
 * value in a dialog. The usual order of calls is a constructor, then init, then
 * chargeComponentFromXml. init stores the config and text helper that the loading code reads.
 * Loading stores the document that RaffraichitAffichage, getValue and setValue query under
 * _strXmlPrefix. An edit starts from item activation or F2 and raises the cancelable
 * BeforeValueChanged. It then gets a datatype node from the delegate, opens Frm_Saisie, writes the
 * result into the shared document and raises ValueChanged.
 */
namespace BeldeLix.Console.CommonControls
{
	using System;
	using System.Drawing;
	using System.Collections;
	using System.ComponentModel;
	using System.Windows.Forms;
	
	using System.Xml;

	using log4net;
	
	using BeldeLix.Console.Resources;
	using BeldeLix.Console.Resources.Configuration;
	using BeldeLix.Console.Resources.Texts;
	using BeldeLix.Console.AdxComponents;
	using System.Reflection;

		public class ObdelixComposant : System.Windows.Forms.UserControl
		{

			#region Delegates

			/// <summary>
			/// Callback that returns the datatype node for a parameter. It receives the loaded
			/// document, the XPath prefix, the parameter node, its lowercased id and the config.
			/// When it returns null, listview1_itemactivate opens no edit dialog.
			/// </summary>
			public delegate XmlNode GetDatatypeDelegate(
				XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig);

			#endregion

			/// <summary>
			/// Edge length in pixels that the Icon setter scales any incoming icon to.
			/// </summary>
			private const int BITMAP_SIZE = 16;
			private Config _cfgConfig;
			private BeldeLix.Console.Resources.Texts.IText _txthelper;
			private XmlDocument _xmlComponent;
			/// <summary>
			/// While true, locked parameters are listed greyed with the lock image; while false
			/// they are left out of the list. showLocks toggles it.
			/// </summary>
			private bool _blockedmode = true;
			/// <summary>
			/// While true, the category tree is shown and the list holds only the parameters of the
			/// selected category. While false, the list holds only parameters not flagged expert.
			/// </summary>
			private bool _bexpertmode;
			/// <summary>
			/// Set by a dialog edit, by setValue, or by RaffraichitAffichage when any parameter has
			/// changed=true. Only chargeComponentFromXml resets it to false.
			/// </summary>
			private bool _bChanged = false;
			private object _tag;
			/// <summary>
			/// Id of the selected category. In expert mode a row shows when its lowercased id
			/// starts with this value plus a dot; for example category "net" shows "net.port".
			/// </summary>
			private string _strCurrentCategory = "";
			/// <summary>
			/// XPath prefix placed before "/params/param" and "/categories" in every query on the
			/// loaded document.
			/// </summary>
			private string _strXmlPrefix = "";
			private GetDatatypeDelegate _getDatatypeDelegateMethod;
			/// <summary>
			/// Taken from the value of the ".installstatus" parameter during loading. IDLE changes
			/// which rows RaffraichitAffichage treats as locked.
			/// </summary>
			private BeldeLix.Console.AdxComponents.CAdxComponentStatus _componentstatus = BeldeLix.Console.AdxComponents.CAdxComponentStatus.UNKNOW;
			/// <summary>
			/// While true, each row selection opens the info panel. The info button and the close
			/// icon set it to false, and no shown code sets it back.
			/// </summary>
			private bool _bHelpAutoMode = true;
			private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
			

			private System.Windows.Forms.Panel panel1;
			private System.Windows.Forms.Panel panTitre;
			private System.Windows.Forms.Panel panInfo;
			private System.Windows.Forms.Label lblParamTitle;
			private System.Windows.Forms.Label lblParamText;
			private System.Windows.Forms.Label lblParamId;
			private System.Windows.Forms.PictureBox icoClose8;
			private System.Windows.Forms.PictureBox icoInfo32;
			private System.Windows.Forms.Panel panel2;
			private System.Windows.Forms.ListView lvParams;
			private System.Windows.Forms.PictureBox pictComp;
			private System.Windows.Forms.ToolBar toolBar;
			private System.Windows.Forms.ToolBarButton btStatus;
			private System.Windows.Forms.ToolBarButton btSeparator;
			private System.Windows.Forms.ToolBarButton btCats;
			private System.Windows.Forms.ToolBarButton btLocks;
			private System.Windows.Forms.ToolBarButton btInfos;
			private System.Windows.Forms.ToolBarButton btToolTip;
			private System.Windows.Forms.Label lbTitle;
			private System.Windows.Forms.TreeView tvParams;
			private System.Windows.Forms.Splitter splitParams;
			private System.Windows.Forms.Splitter splitPans;
			private System.Windows.Forms.ColumnHeader columnHeader1;
			private System.Windows.Forms.ColumnHeader columnHeader2;
			private System.ComponentModel.IContainer components;
			private ObdelixToolTip obdelixToolTip;
			/// <summary>
			/// Guards the toolbar widening in init so that a second init call does not widen it
			/// again.
			/// </summary>
			private bool binit;
			/// <summary>
			/// True once any value has been edited, set, or found flagged changed since the last
			/// load.
			/// </summary>
			public bool Changed
			{
				get { return _bChanged; }
			}

			/// <summary>
			/// Builds the designer controls, then a 13x9 image list holding only the lock image.
			/// Locked rows use it as ImageIndex 0, and listview1_itemactivate refuses to edit any
			/// row with that index. No config is given yet, so the image comes from
			/// Config.getConfig().
			/// </summary>
			public ObdelixComposant()
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				// This call is required by the Windows.Forms Designer.
				InitializeComponent();

				Image imState = BeldeLix.Console.Resources.RessourceHelper.getImage("icn_lock.gif", Config.getConfig()); ;
				lvParams.SmallImageList = new ImageList();
				lvParams.SmallImageList.ColorDepth = ColorDepth.Depth32Bit;
				lvParams.SmallImageList.ImageSize = new Size(13, 9);
				lvParams.SmallImageList.Images.Add(imState);

				// Standard activation fires ItemActivate on double-click; listview1_keyup adds F2
				// as a second way to start an edit.
				lvParams.Activation = ItemActivation.Standard;
				lvParams.ItemActivate += new EventHandler(listview1_itemactivate);
				lvParams.Leave += new EventHandler(listview1_leave);
				lvParams.KeyUp += new KeyEventHandler(listview1_keyup);

			}

			/// <summary>
			/// Runs the parameterless constructor and only logs the config name. The config is not
			/// stored, so init must still be called.
			/// </summary>
			public ObdelixComposant(Config pConfig)
				: this()
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (log.IsDebugEnabled)
				{
					log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");
				}
			}

			/// <summary>
			/// Sets both modes first, because the shared init reads them to set tree visibility and
			/// the pushed state of the buttons.
			/// </summary>
			public void init(GetDatatypeDelegate pDelegateMethod, bool pbLockMode, bool pbExpertMode, Config pConfig)
			{
				this._blockedmode = pbLockMode;
				this._bexpertmode = pbExpertMode;
				this.init(pDelegateMethod, pConfig);
			}
			/// <summary>
			/// Stores the delegate and config and builds the text helper used by every later label
			/// lookup. It must run before chargeComponentFromXml and before the Icon setter falls
			/// back to its default image.
			/// </summary>
			public void init(GetDatatypeDelegate pDelegateMethod, Config pConfig)
			{
				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (log.IsDebugEnabled)
				{
					log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]");
				}

				this._getDatatypeDelegateMethod = pDelegateMethod;
				this._cfgConfig = pConfig;
				this._txthelper = RessourceHelper.getText(this._cfgConfig);
				this.SuspendLayout();

				// The status button stays hidden until a loaded document contains an
				// ".installstatus" parameter.
				this.btStatus.Visible = false;
				this.panInfo.Visible = false;
				if (!this._bexpertmode)
				{
					this.tvParams.Visible = false;
					this.splitParams.Visible = false;
				}
				else
				{
					this.tvParams.Visible = true;
					this.splitParams.Visible = true;
				}
				this.BackColor = System.Drawing.SystemColors.Control;

				// The tooltip starts empty and as wide as the list; lvPar_Resize keeps the two
				// widths equal afterwards.
				this.obdelixToolTip.init(pConfig);
				this.obdelixToolTip.NoMessages();
				this.obdelixToolTip.Width = lvParams.Width;
				this.obdelixToolTip.Top = 20;
				this.obdelixToolTip.Left = 0;
				this.obdelixToolTip.BringToFront();

				this.columnHeader1.Text = this._txthelper.getText("hdrParam");
				this.columnHeader2.Text = this._txthelper.getText("hdrValue");		

				this.icoInfo32.Image = ((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"info32.ico", this._cfgConfig)).ToBitmap();
				this.icoClose8.Image = ((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"close12.ico", this._cfgConfig)).ToBitmap();

				// The order of the added icons fixes the ImageIndex values used across the class:
				// 0 tooltip, 1 info, 2 lock, 3 categories, 4 unknown, 5 active, 6 update, 7 idle.
				ImageList icons = new ImageList();
				// the button icons
				icons.ImageSize = new System.Drawing.Size(16, 16);
				icons.ColorDepth = ColorDepth.Depth32Bit;

				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"showtip16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"info16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"verrou16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"categories16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"unknow32.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"active16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"update16.ico", _cfgConfig) as Icon);
				icons.Images.Add(BeldeLix.Console.Resources.RessourceHelper.getResource(
					BeldeLix.Console.Resources.ResourceTypes.ICON,
					"idle16.ico", _cfgConfig) as Icon);
				// FIN
				this.toolBar.ImageList = icons;

				// In debug configurations the status button gets a drop-down menu listing the four
				// statuses. Otherwise it becomes a plain push button with no drop-down arrow.
				if (this._cfgConfig.BDEBUG)
				{
					ContextMenu popMenu = new ContextMenu();
					RichMenuItem itStatusIdle = new RichMenuItem();
					itStatusIdle.Text = this._txthelper.getText("lblActive");
					itStatusIdle.Icon =
						((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
						BeldeLix.Console.Resources.ResourceTypes.ICON,
						"active16.ico", this._cfgConfig)).ToBitmap();

					RichMenuItem itStatusUpdate = new RichMenuItem(); 
					itStatusUpdate.Text = this._txthelper.getText("lblUpdate");
					itStatusUpdate.Icon =
						((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
						BeldeLix.Console.Resources.ResourceTypes.ICON,
						"update16.ico", this._cfgConfig)).ToBitmap();

					RichMenuItem itStatusActive = new RichMenuItem(); 
					itStatusActive.Text = this._txthelper.getText("lblIdle");
					itStatusActive.Icon =
						((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
						BeldeLix.Console.Resources.ResourceTypes.ICON,
						"idle16.ico", this._cfgConfig)).ToBitmap();

					RichMenuItem itStatusUnknown = new RichMenuItem(); 
					itStatusUnknown.Text = this._txthelper.getText("lblUnknow");
					itStatusUnknown.Icon =
						((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
						BeldeLix.Console.Resources.ResourceTypes.ICON,
						"unknow32.ico", this._cfgConfig)).ToBitmap();

					popMenu.MenuItems.Add(itStatusIdle);
					popMenu.MenuItems.Add(itStatusActive);
					popMenu.MenuItems.Add(itStatusUpdate);
					popMenu.MenuItems.Add(itStatusUnknown);

					this.btStatus.DropDownMenu = popMenu;
					this.btStatus.ImageIndex = 4;
					this.btStatus.Text = this._txthelper.getText("lblUnknow");
				}
				else
				{
					this.btStatus.ImageIndex = 4;
					this.btStatus.Text = this._txthelper.getText("lblUnknow");
					this.toolBar.DropDownArrows = false;
					this.btStatus.Style = ToolBarButtonStyle.PushButton;
				}

			
				// Measures the four status labels in the control font and keeps the widest. The
				// toolbar is right-anchored, so it is moved left and widened by that width to fit
				// the status text. Example: for a widest label of 60 pixels, X goes from 400 to
				// 340 and the width from 136 to 196.
				int maxText = 0;
				maxText = Math.Max(maxText, this.calculate_text(this._txthelper.getText("lblIdle")));
				maxText = Math.Max(maxText, this.calculate_text(this._txthelper.getText("lblUpdate")));
				maxText = Math.Max(maxText, this.calculate_text(this._txthelper.getText("lblActive")));
				maxText = Math.Max(maxText, this.calculate_text(this._txthelper.getText("lblUnknow")));

				if (!this.binit)
				{

					this.binit = true;

					this.toolBar.Location = new System.Drawing.Point(
						this.toolBar.Location.X - maxText,
						this.toolBar.Location.Y);
					this.toolBar.Size = new System.Drawing.Size(
						this.toolBar.Size.Width + maxText,
						this.toolBar.Size.Height);
				}
				// Button images follow the icon order above, and the pushed states mirror the lock
				// and expert modes passed in.
				this.btToolTip.ImageIndex = 0;
				this.btInfos.ImageIndex = 1;
				this.btLocks.ImageIndex = 2;
				this.btLocks.Pushed = this._blockedmode;
				this.btCats.ImageIndex = 3;
				this.btCats.Pushed = this._bexpertmode;
				this.btInfos.Pushed = false;
				this.btToolTip.Pushed = false;
				this.toolBar.TextAlign = ToolBarTextAlign.Right;

				// Turns HideSelection back to true after the designer set it to false.
				this.lvParams.MultiSelect = false;
				this.lvParams.FullRowSelect = true;
				this.lvParams.HideSelection = true;
				this.lblParamTitle.Text = "";
				this.lblParamText.Text = "";
				this.lblParamId.Text = "";

				// Layout was suspended while controls changed; it is resumed here, then the
				// control is invalidated and updated so it repaints at once.
				this.ResumeLayout(false);
				this.Invalidate(true);
				this.Update();
			}

			// Pour recharger avec un nouveau XML
			public void chargeComponentFromXml(XmlDocument pxmlComponent, string pstrXmlPrefix)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (log.IsDebugEnabled)
				{
					log.Debug("[pxmlComponent=\"" + pxmlComponent + "\",pstrXmlPrefix=\"" + pstrXmlPrefix + "\"]");
				}
	
				// The caller's XmlDocument is kept by reference, so dialog edits and setValue
				// write straight into the caller's document.
				this._xmlComponent = pxmlComponent;

				// Reset du tag
				this.Tag = this._xmlComponent;

				this._strXmlPrefix = pstrXmlPrefix;
				// Cleared on each load; the RaffraichitAffichage call below sets it again if any
				// parameter is already flagged changed.
				this._bChanged = false;

				// Finds the status parameter by its lowercased id ending in ".installstatus" and
				// maps its uppercased value to a status, an icon and colours. Colours go back to
				// the defaults before the switch so an earlier red state does not remain. If
				// several such parameters exist, the last one decides.
				XmlNodeList nodes = this._xmlComponent.SelectNodes(this._strXmlPrefix + "/params/param");
				foreach (XmlNode xnParam in nodes)
				{
					string strIdParam = xnParam.Attributes["id"].InnerText.ToLower();
					if (strIdParam.EndsWith(".installstatus"))
					{
						this.btStatus.Visible = true;
						string strValue = xnParam.SelectSingleNode("./value_current").InnerText;
						this.lbTitle.ForeColor = SystemColors.ControlText;
						this.toolBar.ForeColor = SystemColors.ControlText;
						BackColor = SystemColors.Control;
						switch (strValue.ToUpper())
						{
							case "IDLE":
								this._componentstatus = BeldeLix.Console.AdxComponents.CAdxComponentStatus.IDLE;
								this.btStatus.ImageIndex = 7;
								this.btStatus.Text = this._txthelper.getText("lblIdle");
								break;
							case "UPDATE":
								this._componentstatus = BeldeLix.Console.AdxComponents.CAdxComponentStatus.UPDATE;
								this.btStatus.ImageIndex = 6;
								this.btStatus.Text = this._txthelper.getText("lblUpdate");
								BackColor = ConfigCST.updateColor;
								lblParamText.Text = this._txthelper.getText("msgUpdateDetect");
								lblParamTitle.Text = this._txthelper.getText("lblUpdateDetect");
								lblParamId.Text = "";
								// showInfo toggles the panel, so it is called only when the panel
								// is closed; for example an "Update" value opens the panel with
								// the update message.
								if (!this.btInfos.Pushed)
								{
									this.showInfo();
								}
								// pour en faire apparaitre qu'une fois
								break;
							case "ACTIVE":
								this.btStatus.ImageIndex = 5;
								this._componentstatus = BeldeLix.Console.AdxComponents.CAdxComponentStatus.ACTIVE;
								this.btStatus.Text = this._txthelper.getText("lblActive");

								break;
							// Any value other than IDLE, UPDATE or ACTIVE, including an empty one,
							// shows as unknown on a red background with white text.
							default:
								this.btStatus.ImageIndex = 4;
								this._componentstatus = BeldeLix.Console.AdxComponents.CAdxComponentStatus.UNKNOW;
								BackColor = System.Drawing.Color.Red;
								this.lbTitle.ForeColor = System.Drawing.Color.White;
								this.btStatus.Text = this._txthelper.getText("lblUnknow");
								this.toolBar.ForeColor = System.Drawing.Color.White;
								break;
						}
					}
				}

				// The document must contain a categories node under the prefix, because
				// addChildrenCats calls SelectNodes on the node it is given.
				this.tvParams.Nodes.Clear();
				this.addChildrenCats(_xmlComponent.SelectSingleNode(this._strXmlPrefix + "/categories"), this.tvParams.Nodes);

				this.RaffraichitAffichage();
			}

			/// <summary> 
			/// Required method for Designer support - do not modify 
			/// the contents of this method with the code editor.
			/// </summary>
			private void InitializeComponent()
			{
				this.panel1 = new System.Windows.Forms.Panel();
				this.panel2 = new System.Windows.Forms.Panel();
				this.lvParams = new System.Windows.Forms.ListView();
				this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
				this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
				this.splitParams = new System.Windows.Forms.Splitter();
				this.splitPans = new System.Windows.Forms.Splitter();
				this.tvParams = new System.Windows.Forms.TreeView();
				this.panInfo = new System.Windows.Forms.Panel();
				this.lblParamTitle = new System.Windows.Forms.Label();
				this.lblParamText = new System.Windows.Forms.Label();
				this.lblParamId = new System.Windows.Forms.Label();
				this.icoClose8 = new System.Windows.Forms.PictureBox();
				this.icoInfo32 = new System.Windows.Forms.PictureBox();
				this.panTitre = new System.Windows.Forms.Panel();
				this.toolBar = new System.Windows.Forms.ToolBar();
				this.btStatus = new System.Windows.Forms.ToolBarButton();
				this.btSeparator = new System.Windows.Forms.ToolBarButton();
				this.btCats = new System.Windows.Forms.ToolBarButton();
				this.btLocks = new System.Windows.Forms.ToolBarButton();
				this.btInfos = new System.Windows.Forms.ToolBarButton();
				this.btToolTip = new System.Windows.Forms.ToolBarButton();
				this.lbTitle = new System.Windows.Forms.Label();
				this.pictComp = new System.Windows.Forms.PictureBox();
				this.obdelixToolTip = new ObdelixToolTip();
				this.panel1.SuspendLayout();
				this.panel2.SuspendLayout();
				this.panInfo.SuspendLayout();
				this.panTitre.SuspendLayout();
				this.SuspendLayout();
				// 
				// panel1
				// 
				this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
				this.panel1.Controls.Add(this.panel2);
				panel2.Controls.Add(this.splitPans);
				panel1.Controls.Add(this.panInfo);
				panel1.Controls.Add(this.panTitre);
				panel1.Dock = System.Windows.Forms.DockStyle.Fill;
				panel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				panel1.Location = new System.Drawing.Point(0, 0);
				panel1.Name = "panel1";
				panel1.Size = new System.Drawing.Size(545, 255);
				panel1.TabIndex = 0;
				panel2.Controls.Add(this.obdelixToolTip);
				panel2.Controls.Add(this.lvParams);
				panel2.Controls.Add(this.splitParams);
				panel2.Controls.Add(this.tvParams);
				panel2.Dock = System.Windows.Forms.DockStyle.Fill;
				panel2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				panel2.Location = new System.Drawing.Point(0, 32);
				panel2.Name = "panel2";
				panel2.Size = new System.Drawing.Size(541, 163);
				panel2.TabIndex = 8;
				// 
				// lvParams
				// 
				this.lvParams.BorderStyle = System.Windows.Forms.BorderStyle.None;
				this.lvParams.Columns.AddRange(new System.Windows.Forms.ColumnHeader[]
				{
					this.columnHeader1,
					this.columnHeader2
				});
				this.lvParams.Dock = System.Windows.Forms.DockStyle.Fill;
				this.lvParams.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lvParams.FullRowSelect = true;
				this.lvParams.GridLines = true;
				this.lvParams.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
				this.lvParams.HideSelection = false;
				this.lvParams.Location = new System.Drawing.Point(131, 0);
				this.lvParams.MultiSelect = false;
				this.lvParams.Name = "lvParams";
				this.lvParams.Size = new System.Drawing.Size(410, 163);
				this.lvParams.TabIndex = 2;
				this.lvParams.View = System.Windows.Forms.View.Details;
				this.lvParams.SelectedIndexChanged += new System.EventHandler(this.LvParamsSelectedIndexChanged);
				this.lvParams.Resize += new EventHandler(this.lvPar_Resize);
				this.obdelixToolTip.BackColor = System.Drawing.SystemColors.Info;
				this.obdelixToolTip.Location = new System.Drawing.Point(168, 208);
				this.obdelixToolTip.Name = "obdelixToolTip";
				this.obdelixToolTip.Size = new System.Drawing.Size(464, 28);
				this.obdelixToolTip.TabIndex = 6;
				this.obdelixToolTip.Visible = false;
				// Cette fonction est executée quand le bouton de fermeture du ToolTip est appuyé
				this.obdelixToolTip.CloseObdelixToolTip += new System.EventHandler(this.ObdelixToolTipClose_Resize);
				// 
				// columnHeader1
				// 
				this.columnHeader1.Text = "Parameters";
				this.columnHeader1.Width = 250;
				// 
				// columnHeader2
				// 
				this.columnHeader2.Text = "values";
				this.columnHeader2.Width = 400;
				// 
				// splitParams
				// 
				this.splitParams.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
				this.splitParams.Location = new System.Drawing.Point(128, 0);
				this.splitParams.Name = "splitParams";
				this.splitParams.Size = new System.Drawing.Size(3, 163);
				this.splitParams.TabIndex = 1;
				this.splitParams.TabStop = false;
				// 
				// splitPans
				// 
				this.splitPans.BorderStyle = System.Windows.Forms.BorderStyle.None;
				this.splitPans.Dock = System.Windows.Forms.DockStyle.Bottom;
				this.splitPans.Location = new System.Drawing.Point(0, 130);
				this.splitPans.Name = "splitPans";
				this.splitPans.Size = new System.Drawing.Size(163, 3);
				this.splitPans.TabIndex = 1;
				this.splitPans.TabStop = false;
				// 
				// tvParams
				// 
				this.tvParams.BorderStyle = System.Windows.Forms.BorderStyle.None;
				this.tvParams.Dock = System.Windows.Forms.DockStyle.Left;
				this.tvParams.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.tvParams.Location = new System.Drawing.Point(0, 0);
				this.tvParams.Name = "tvParams";
				this.tvParams.Size = new System.Drawing.Size(128, 163);
				this.tvParams.TabIndex = 0;
				this.tvParams.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(TvParamsAfterSelect);
				// 
				// panInfo
				// 
				this.panInfo.BackColor = System.Drawing.SystemColors.Info;
				this.panInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
				this.panInfo.Controls.Add(this.lblParamTitle);
				this.panInfo.Controls.Add(this.lblParamText);
				this.panInfo.Controls.Add(this.lblParamId);
				this.panInfo.Controls.Add(this.icoClose8);
				this.panInfo.Controls.Add(this.icoInfo32);
				this.panInfo.Dock = System.Windows.Forms.DockStyle.Bottom;
				this.panInfo.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.panInfo.Location = new System.Drawing.Point(0, 195);
				this.panInfo.Name = "panInfo";
				this.panInfo.Size = new System.Drawing.Size(541, 56);
				this.panInfo.TabIndex = 7;
				// 
				// lblParamTitle
				// 
				this.lblParamTitle.FlatStyle = System.Windows.Forms.FlatStyle.System;
				this.lblParamTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lblParamTitle.Location = new System.Drawing.Point(48, 8);
				this.lblParamTitle.Name = "lblParamTitle";
				this.lblParamTitle.Size = new System.Drawing.Size(272, 16);
				this.lblParamTitle.TabIndex = 4;
				this.lblParamTitle.Text = "lblParamTitle";
				// 
				// lblParamText
				// 
				this.lblParamText.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
				this.lblParamText.FlatStyle = System.Windows.Forms.FlatStyle.System;
				this.lblParamText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lblParamText.Location = new System.Drawing.Point(48, 24);
				this.lblParamText.Name = "lblParamText";
				this.lblParamText.Size = new System.Drawing.Size(481, 48);
				this.lblParamText.TabIndex = 3;
				this.lblParamText.Text = "lblparamText";
				// 
				// lblParamId
				// 
				this.lblParamId.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
				this.lblParamId.FlatStyle = System.Windows.Forms.FlatStyle.System;
				this.lblParamId.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lblParamId.Location = new System.Drawing.Point(288, 0);
				this.lblParamId.Name = "lblParamId";
				this.lblParamId.Size = new System.Drawing.Size(216, 16);
				this.lblParamId.TabIndex = 2;
				this.lblParamId.Text = "lblParamId";
				this.lblParamId.TextAlign = System.Drawing.ContentAlignment.TopRight;
				// 
				// icoClose8
				// 
				this.icoClose8.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
				this.icoClose8.Location = new System.Drawing.Point(521, 4);
				this.icoClose8.Name = "icoClose8";
				this.icoClose8.Size = new System.Drawing.Size(12, 12);
				this.icoClose8.TabIndex = 1;
				this.icoClose8.TabStop = false;
				this.icoClose8.Click += new System.EventHandler(this.icoClose8_Click);
				// 
				// icoInfo32
				// 
				this.icoInfo32.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left);
				this.icoInfo32.Location = new System.Drawing.Point(8, 12);
				this.icoInfo32.Name = "icoInfo32";
				this.icoInfo32.Size = new System.Drawing.Size(32, 28);
				this.icoInfo32.TabIndex = 0;
				this.icoInfo32.TabStop = false;
				// 
				// panTitre
				// 
				this.panTitre.Controls.Add(this.toolBar);
				this.panTitre.Controls.Add(this.lbTitle);
				this.panTitre.Controls.Add(this.pictComp);
				this.panTitre.Dock = System.Windows.Forms.DockStyle.Top;
				this.panTitre.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.panTitre.Location = new System.Drawing.Point(0, 0);
				this.panTitre.Name = "panTitre";
				this.panTitre.Size = new System.Drawing.Size(541, 32);
				this.panTitre.TabIndex = 0;
				// 
				// toolBar
				// 
				this.toolBar.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
				this.toolBar.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
				this.toolBar.AutoSize = false;
				this.toolBar.Buttons.AddRange(new System.Windows.Forms.ToolBarButton[]
				{
					this.btStatus,
					this.btSeparator,
					this.btCats,
					this.btLocks,
					this.btInfos,
					this.btToolTip
				});
				this.toolBar.Divider = false;
				this.toolBar.Dock = System.Windows.Forms.DockStyle.None;
				this.toolBar.DropDownArrows = true;
				this.toolBar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.toolBar.Location = new System.Drawing.Point(400, 0);
				this.toolBar.Name = "toolBar";
				this.toolBar.ShowToolTips = true;
				this.toolBar.Size = new System.Drawing.Size(136, 26);
				this.toolBar.TabIndex = 1;
				this.toolBar.Wrappable = false;
				this.toolBar.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar_ButtonClick);
				// 
				// btStatus
				// 
				this.btStatus.Style = System.Windows.Forms.ToolBarButtonStyle.DropDownButton;
				// 
				// btSeparator
				// 
				this.btSeparator.Style = System.Windows.Forms.ToolBarButtonStyle.Separator;

				this.lbTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lbTitle.Location = new System.Drawing.Point(24, 8);
				this.lbTitle.FlatStyle = FlatStyle.System;
				this.lbTitle.Name = "lbTitle";
				this.lbTitle.Size = new System.Drawing.Size(320, 16);
				this.lbTitle.TabIndex = 2;
				this.lbTitle.Text = "label1";

				this.lbTitle.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);

				this.pictComp.Location = new System.Drawing.Point(8, 8);
				this.pictComp.Name = "pictComp";
				this.pictComp.Size = new System.Drawing.Size(16, 16);
				this.pictComp.TabIndex = 0;
				this.pictComp.TabStop = false;
				// 
				// ObdelixComposant
				// 
				this.Controls.Add(this.panel1);
				this.Name = "ObdelixComposant";
				this.Size = new System.Drawing.Size(545, 255);
				this.panel1.ResumeLayout(false);
				this.panel2.ResumeLayout(false);

				this.panInfo.ResumeLayout(false);
				this.panTitre.ResumeLayout(false);
				this.ResumeLayout(false);
			}

			/// <summary>
			/// Declared without override, so it hides Control.Tag and stores the value in _tag;
			/// chargeComponentFromXml sets it to the loaded document.
			/// </summary>
			public object Tag
			{
				get
				{
					if (log.IsInfoEnabled)
					{
						log.Info(MethodBase.GetCurrentMethod().Name);
					}

					return this._tag;
				}
				set
				{
					if (log.IsInfoEnabled)
					{
						log.Info(MethodBase.GetCurrentMethod().Name);
					}

					if (log.IsDebugEnabled)
					{
						log.Debug("[value=\"" + value + "\"]");
					}

					this._tag = value;
				}
			}

			/// <summary>
			/// Write-only. Redraws the icon into a 16x16 bitmap with bilinear scaling. A null value
			/// shows the unknown icon instead, which needs the config set by init.
			/// </summary>
			public Icon Icon
			{
				set
				{
					if (log.IsInfoEnabled)
					{
						log.Info(MethodBase.GetCurrentMethod().Name);
					}

					if (log.IsDebugEnabled)
					{
						log.Debug("[value=\"" + value + "\"]");
					}

					if (value != null)
					{
						System.Drawing.Bitmap bm = new Bitmap(BITMAP_SIZE, BITMAP_SIZE);
						System.Drawing.Graphics graph = System.Drawing.Graphics.FromImage(bm);
						graph.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
						graph.DrawImage((System.Drawing.Bitmap)value.ToBitmap(), 0, 0, BITMAP_SIZE, BITMAP_SIZE);
						this.pictComp.Image = (System.Drawing.Image)bm;
					}
					else
					{
						this.pictComp.Image = ((Icon)BeldeLix.Console.Resources.RessourceHelper.getResource(
							BeldeLix.Console.Resources.ResourceTypes.ICON,
							"unknow16.ico", this._cfgConfig)).ToBitmap();
					}
				
				}
			}
			/// <summary>
			/// Reads and writes the text of the header label.
			/// </summary>
			public string Title
			{
				get
				{
					if (log.IsInfoEnabled)
					{
						log.Info(MethodBase.GetCurrentMethod().Name);
					}

					return this.lbTitle.Text;
				}
				set
				{
					if (log.IsInfoEnabled)
					{
						log.Info(MethodBase.GetCurrentMethod().Name);
					}

					if (log.IsDebugEnabled)
					{
						log.Debug("[value=\"" + value + "\"]");
					}

					this.lbTitle.Text = value;
				}

			}

			/// <summary>
			/// Dispatches by the button's position in the toolbar: 0 is status, 1 the separator,
			/// then 2 categories, 3 locks, 4 info and 5 tooltip. Reordering the buttons in
			/// InitializeComponent changes this mapping.
			/// </summary>
			private void toolBar_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (log.IsDebugEnabled)
				{
					log.Debug("[button=\"" + this.toolBar.Buttons.IndexOf(e.Button) + "\"]");
				}

				switch (this.toolBar.Buttons.IndexOf(e.Button))
				{
					case 2:
						this.showCats();
						break;
					case 3:
						this.showLocks();
						break;
					case 4:
						// Using the info button once stops row selection from opening the panel
						// for the rest of this control's life.
						if (this._bHelpAutoMode)
						{
							this._bHelpAutoMode = false;
						}
						this.showInfo();
						break;
					case 5:
						// Toggles the tooltip strip and keeps the button's pushed state in step
						// with it; Top 20 puts the strip back at the same place each time it
						// opens.
						if (this.obdelixToolTip.Visible)
						{
							this.btToolTip.Pushed = false;
							this.obdelixToolTip.Hide();
						}
						else
						{
							this.btToolTip.Pushed = true;
							this.obdelixToolTip.BringToFront();
							this.obdelixToolTip.Top = 20;
							this.obdelixToolTip.Show();				
						}
						break;
					default:
						break;
				}
			}

			/// <summary>
			/// The close icon sits on the open panel, so it turns auto help off and the toggle in
			/// showInfo closes the panel.
			/// </summary>
			private void icoClose8_Click(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this._bHelpAutoMode = false;
				this.showInfo();
			}

			/// <summary>
			/// The three status handlers only log.
			/// </summary>
			private void btStatus_idle_Click(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

			}

			private void btStatus_update_Click(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

			}

			private void btStatus_active_Click(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

			}

			/// <summary>
			/// Returns the lowercased id stored in the Tag of the selected row, or null when no row
			/// is selected.
			/// </summary>
			public string SelectedParam
			{
				get
				{
					string strSelect = null;
					if (this.lvParams.SelectedItems.Count > 0)
					{
						strSelect = (string)this.lvParams.SelectedItems[0].Tag;
					}
					return strSelect;
				}
			}

			/// <summary>
			/// Fills the info panel for the selected row and, in auto help mode, opens it. When
			/// nothing is selected it clears the three labels.
			/// </summary>
			private void LvParamsSelectedIndexChanged(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (lvParams.SelectedItems.Count > 0)
				{
					string strIdParametre = (string)lvParams.SelectedItems[0].Tag;
					// XPath translate lowercases each @id so that it matches the lowercased id in
					// the row Tag. The node is assumed to exist because the rows were built from
					// the same document.
					XmlNode xnParam = this._xmlComponent.SelectSingleNode(this._strXmlPrefix + "/params/param[translate(@id,'ABCDEFGHIJKLMNOPQRSTUVWXYZ','abcdefghijklmnopqrstuvwxyz')='" + strIdParametre + "']");
					this.lblParamId.Text = strIdParametre;


					// The title uses the configured language and falls back to the default
					// language. If neither label exists, the title keeps its previous text; the
					// info text below follows the same rule.
					if (xnParam.SelectSingleNode("./label/" +
						this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()) != null)
					{
						lblParamTitle.Text = xnParam.SelectSingleNode("./label/" +
							this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()).InnerText;
					}
					else
						if (xnParam.SelectSingleNode("./label/" + ConfigCST.CST_DICT_DEFAULT_LANG) != null)
					{
						lblParamTitle.Text = xnParam.SelectSingleNode("./label/" + ConfigCST.CST_DICT_DEFAULT_LANG).InnerText;
					}

					if (xnParam.SelectSingleNode("./info/" +
						this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()) != null)
					{
						lblParamText.Text = xnParam.SelectSingleNode("./info/" +
							this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()).InnerText;
					}
					else
						if (xnParam.SelectSingleNode("./info/" + ConfigCST.CST_DICT_DEFAULT_LANG) != null)
					{
						lblParamText.Text = xnParam.SelectSingleNode("./info/" + ConfigCST.CST_DICT_DEFAULT_LANG).InnerText;
					}
					// Unpushing the info button first makes the toggle in showInfo always open the
					// panel, whatever its state was.
					if (this._bHelpAutoMode)
					{
						this.btInfos.Pushed = false;
						this.listview1_enter(sender, e);
					}
				}
				else
				{
					this.lblParamTitle.Text = "";
					this.lblParamText.Text = "";
					this.lblParamId.Text = "";
				}
				this.Invalidate(true);

			}

			/// <summary>
			/// Takes the category id from the chosen tree node's Tag and rebuilds the list for it.
			/// </summary>
			private void TvParamsAfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this._strCurrentCategory = (string)e.Node.Tag;
				this.RaffraichitAffichage();
			}

			/// <summary>
			/// The value column fills the width left after the first column, less 18 pixels.
			/// Example: list width 410 and first column 250 give 142.
			/// </summary>
			private void lvPar_Resize(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this.lvParams.Columns[1].Width = this.lvParams.Width - this.lvParams.Columns[0].Width - 18;
				this.obdelixToolTip.Width = lvParams.Width;
			}

			/// <summary>
			/// Raised by the tooltip's close button; it only resets the tooltip button's pushed
			/// state.
			/// </summary>
			private void ObdelixToolTipClose_Resize(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this.btToolTip.Pushed = false;
			}

			/// <summary>
			/// Toggles the info panel; LvParamsSelectedIndexChanged unpushes the info button first,
			/// so this call opens it.
			/// </summary>
			private void listview1_enter(object sender, System.EventArgs e)
			{

				showInfo();
			}

			/// <summary>
			/// When the list loses focus with the info panel open, the toggle closes the panel.
			/// </summary>
			private void listview1_leave(object sender, System.EventArgs e)
			{

				if (btInfos.Pushed)
				{
					showInfo();
				}
			}
			/// <summary>
			/// F2 starts the same edit flow as activating the row.
			/// </summary>
			private void listview1_keyup(object sender, KeyEventArgs e)
			{
				if (e.KeyCode == Keys.F2)
				{
					listview1_itemactivate(sender, e);
				}
			}

			/// <summary>
			/// Edits the selected row unless it shows the lock image (index 0). Every error is
			/// caught, shown in a message box in debug mode and always passed to MODULETRACE.
			/// </summary>
			private void listview1_itemactivate(object sender, System.EventArgs e)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				try
				{
					if ((lvParams.SelectedItems.Count > 0) && (lvParams.SelectedItems[0] != null) && (lvParams.SelectedItems[0].ImageIndex != 0))
					{

						string strIdParametre = (string)lvParams.SelectedItems[0].Tag;
						// BeforeValueChange
						CancelEventArgs cancelArg = new CancelEventArgs(false);
						this.OnBeforeValueChanged(cancelArg);
						if (cancelArg.Cancel)
						{
							return;
						}
						XmlNode xnParam = this._xmlComponent.SelectSingleNode(this._strXmlPrefix + "/params/param[translate(@id,'ABCDEFGHIJKLMNOPQRSTUVWXYZ','abcdefghijklmnopqrstuvwxyz')='" + strIdParametre + "']");

						// 30/10/2006 : Puisque c'est le mot de passe du serveur de connexion, on sauvegarde le serveur de connexion
						string strNomServeur = null;
						// The first parameter whose id ends in ".servername" supplies the server
						// name, copied as a child element into the edited parameter so the dialog
						// can see it. The scan is case-sensitive, unlike the ".installstatus"
						// scan. An existing servername child is reused, so repeated edits keep
						// a single servername child.
						XmlNodeList xnlParams = this._xmlComponent.SelectNodes(this._strXmlPrefix + "/params/param");
						foreach (XmlNode xnParamMonitor in xnlParams)
						{
							string strIdParametreMonitor = xnParamMonitor.Attributes["id"].InnerText;
							if (strIdParametreMonitor.EndsWith(".servername"))
							{
								strNomServeur = xnParamMonitor.SelectSingleNode("./value_current").InnerText;
								XmlNode xnServername = xnParam.SelectSingleNode("./servername");
								if (xnServername == null)
								{
									xnServername = this._xmlComponent.CreateElement("servername");
									xnParam.AppendChild(xnServername);
								}
								xnServername.InnerText = strNomServeur;
								break;
							}
						}

						// With no delegate, or when it returns no datatype node, no dialog opens
						// and nothing changes.
						if(this._getDatatypeDelegateMethod!= null)
						{
						XmlNode xnDatatype = this._getDatatypeDelegateMethod(this._xmlComponent, this._strXmlPrefix, xnParam, strIdParametre, this._cfgConfig);
							if (xnDatatype != null)
							{
								try
								{
									Frm_Saisie dlgSaisie
										= new Frm_Saisie(xnParam, xnDatatype, strIdParametre, this._cfgConfig);
									if (dlgSaisie.ShowDialog() == DialogResult.OK)
									{
										// A null StrValue after OK leaves the parameter as it was.
										if (dlgSaisie.StrValue != null)
										{
											string updatedValue = dlgSaisie.StrValue;
											// CHIFFRAGE DU MOT DE PASSE
											try
											{
												// The part of the format before the first colon,
												// minus its first character, gives the type. For
												// example "xpassword:8" yields "password", and that
												// value is encrypted before it is stored. If any
												// step fails, such as a missing format node, the
												// entered text is stored unchanged.
												string strFormat = xnDatatype.SelectSingleNode("format").InnerText;
												string[] aFormat = strFormat.Split(':');
												string strType = aFormat[0].Substring(1);
												if (strType == "password")
												{
													updatedValue = BeldeLix.Console.Comm.Client.AdxServeur.cryptPasswd(updatedValue);
												}
											}
											catch
											{}
											// end
											xnParam.SelectSingleNode("./value_current").InnerText = updatedValue;
											// Stores the changed flag as "True", shows the row in
											// blue with the stored (possibly encrypted) value, and
											// raises ValueChanged with the lowercased id.
											xnParam.SelectSingleNode("./changed").InnerText = bool.TrueString;
											this.lvParams.SelectedItems[0].ForeColor = System.Drawing.Color.Blue;
											this.lvParams.SelectedItems[0].SubItems[1].Text = updatedValue;
											this._bChanged = true;
											PropertyChangedEventArgs argument = new PropertyChangedEventArgs(strIdParametre);
											this.OnValueChanged(argument);
										}
									}
								}
								catch (System.Exception eExecution)
								{
									// Errors from the dialog or the encryption step are reported
									// here and do not reach the outer handler.
									if (this._cfgConfig.BDEBUG)
									{
										MessageBox.Show(eExecution.Message + "\r\n" + eExecution.StackTrace,
											"Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
									}
									this._cfgConfig.MODULETRACE.error(eExecution);
								}
							}
						}
					}
				}
				catch (System.Exception eExecution)
				{
					if (this._cfgConfig.BDEBUG)
					{
						MessageBox.Show(eExecution.Message + "\r\n" + eExecution.StackTrace,
							"Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					this._cfgConfig.MODULETRACE.error(eExecution);
				}
			}

			/// <summary>
			/// Toggles the info panel and btInfos.Pushed together, so callers read btInfos.Pushed
			/// as the panel's visibility.
			/// </summary>
			private void showInfo()
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this.SuspendLayout();
				if (this.btInfos.Pushed)
				{
					this.panInfo.Visible = false;
					this.btInfos.Pushed = false;
				}
				else
				{
					this.panInfo.Visible = true;
					this.btInfos.Pushed = true;

				}
				this.ResumeLayout();
				this.Invalidate(true);
			}

			/// <summary>
			/// Flips between greying locked rows and hiding them, then rebuilds the list.
			/// </summary>
			private void showLocks()
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (this.btLocks.Pushed)
				{
					this._blockedmode = false;
					this.btLocks.Pushed = false;
				}
				else
				{
					this._blockedmode = true;
					this.btLocks.Pushed = true;
				}
				this.RaffraichitAffichage();
			}

			/// <summary>
			/// Entering expert mode clears the category, so until a tree node is chosen the list
			/// shows only ids that start with a dot. Leaving expert mode hides the tree but keeps
			/// the category.
			/// </summary>
			private void showCats()
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (this.btCats.Pushed)
				{

					this.tvParams.Visible = false;
					this.splitParams.Visible = false;
					this.btCats.Pushed = false;
					this._bexpertmode = false;
				}
				else
				{
					this.tvParams.Visible = true;
					this.splitParams.Visible = true;
					this.btCats.Pushed = true;
					this._bexpertmode = true;
					this._strCurrentCategory = "";
				}
				this.RaffraichitAffichage();
			}

			/// <summary>
			/// Measures text width in the control font on a 1x1 bitmap's Graphics and truncates it
			/// to whole pixels.
			/// </summary>
			private int calculate_text(string pText)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				if (log.IsDebugEnabled)
				{
					log.Debug("[pText=\"" + pText + "\"]");
				}

				Font ft = new Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				Bitmap bm = new Bitmap(1, 1);
				Graphics graph = Graphics.FromImage(bm);
				int sizeText = (int)graph.MeasureString(pText, ft).Width;
				graph.Dispose();
				return sizeText;
			}

			/// <summary>
			/// Clears and rebuilds the list from the loaded document, so chargeComponentFromXml
			/// must have run first. Each parameter needs an id attribute and value_current and
			/// value_init children.
			/// </summary>
			public void RaffraichitAffichage()
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this.lvParams.BeginUpdate();
				this.lvParams.Items.Clear();

				XmlNodeList nodes = this._xmlComponent.SelectNodes(this._strXmlPrefix + "/params/param");
				int irow = 1;
				foreach (XmlNode xnParam in nodes)
				{
					if (log.IsDebugEnabled)
					{
						log.Debug(xnParam.InnerXml);
					}

					string strParam = xnParam.InnerXml;
					string strId = xnParam.Attributes["id"].InnerText.ToLower();
					string strValue = xnParam.SelectSingleNode("./value_current").InnerText;
					string strValueInit = xnParam.SelectSingleNode("./value_init").InnerText;

					// The hidden, expert, locked, changed and updated flags are read with
					// bool.Parse inside try blocks. A missing node or any text other than true or
					// false, in any case, counts as false.
					bool bcatbyhidden = false;
					try
					{
						string strHidden = xnParam.SelectSingleNode("./hidden").InnerText;
						bcatbyhidden = bool.Parse(xnParam.SelectSingleNode("./hidden").InnerText);
					}
					catch
					{}
					bool bcatbyexpert = false;
					try
					{
						string strExpert = xnParam.SelectSingleNode("./expert").InnerText;
						bcatbyexpert = bool.Parse(xnParam.SelectSingleNode("./expert").InnerText);
					}
					catch
					{}
					bool bcatbylocked = false;
					try
					{
						string strLockedMode = xnParam.SelectSingleNode("./locked").InnerText;
						bcatbylocked = bool.Parse(xnParam.SelectSingleNode("./locked").InnerText);
					}
					catch
					{}
					bool bcatbychanged = false;
					try
					{
						string strChanged = xnParam.SelectSingleNode("./changed").InnerText;
						bcatbychanged = bool.Parse(xnParam.SelectSingleNode("./changed").InnerText);
						if (bcatbychanged)
						{
							this._bChanged = true;
						}
					}
					catch
					{}
					bool bcatbyUptodated = false;
					try
					{
						string strUptodated = xnParam.SelectSingleNode("./updated").InnerText;
						bcatbyUptodated = bool.Parse(xnParam.SelectSingleNode("./updated").InnerText);
					}
					catch
					{}

					// initbyconsole takes priority over initbyinstall. These reads are not in a
					// try block, so unparsable text throws out of the refresh.
					bool bcatbyinstall = false;
					if (xnParam.SelectSingleNode("./initbyconsole") != null)
					{
						bcatbyinstall = bool.Parse(xnParam.SelectSingleNode("./initbyconsole").InnerText);
					}
					else if (xnParam.SelectSingleNode("./initbyinstall") != null)
					{
						bcatbyinstall = bool.Parse(xnParam.SelectSingleNode("./initbyinstall").InnerText);
					}
				
					if (!bcatbyhidden)
					{
						// In normal mode only non-expert parameters show. In expert mode the
						// category prefix alone decides, whatever the expert flag says.
						if (((!bcatbyexpert) && (!this._bexpertmode)) || ((this._bexpertmode) && (strId.StartsWith(this._strCurrentCategory + "."))))
						{
							// The row label uses the configured language, then the default
							// language, then the lowercased id.
							string strToUse = "";
							if (xnParam.SelectSingleNode("./label/" +
								this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()) != null)
							{
								strToUse = xnParam.SelectSingleNode("./label/" +
									this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower()).InnerText;
							}
							else
								if (xnParam.SelectSingleNode("./label/" + ConfigCST.CST_DICT_DEFAULT_LANG) != null)
							{
								strToUse = xnParam.SelectSingleNode("./label/" + ConfigCST.CST_DICT_DEFAULT_LANG).InnerText;
							}
							else
							{
								strToUse = strId;
							}
							ListViewItem row = new ListViewItem(strToUse);
							row.Tag = strId;

							row.SubItems.Add(strValue);

							// While the component is IDLE, a parameter not set by install or
							// console counts as locked. In any other status the locked flag
							// decides. A locked row is greyed with the lock image in lock mode;
							// otherwise continue drops it before irow advances, so the striping
							// stays unbroken.
							if (this._componentstatus == BeldeLix.Console.AdxComponents.CAdxComponentStatus.IDLE)
							{
								if (bcatbyinstall)
								{
									if (bcatbychanged)
									{
										row.ForeColor = System.Drawing.Color.Blue;
									}
								}
								else
								{
									if (this._blockedmode)
									{
										row.ForeColor = System.Drawing.Color.DimGray;
										row.ImageIndex = 0;
									}
									else
									{
										continue;
									}
								}
							}
							else
							{
								if (bcatbylocked)
								{
									if (this._blockedmode)
									{
										row.ForeColor = System.Drawing.Color.DimGray;
										row.ImageIndex = 0;
									}
									else
									{
										continue;
									}
								}
								else
								{
									if (bcatbychanged)
									{
										row.ForeColor = System.Drawing.Color.Blue;
									}
								}
							}

							// irow counts only added rows, starting at 1, so the first, third and
							// fifth visible rows get the pale stripe.
							int pair = irow % 2;
							if (pair == 1)
							{	
								// coloration des lignes
								row.BackColor = System.Drawing.Color.GhostWhite;	
							}

							// Updated rows take the update colour over the stripe. The first one
							// adds a third column for the initial value and narrows the value
							// column to 200. Items.Clear does not remove columns, so later
							// refreshes keep three columns.
							if (bcatbyUptodated)
							{
								row.BackColor = ConfigCST.updateColor;	
								if (lvParams.Columns.Count < 3)
								{
									ColumnHeader cl3 = new ColumnHeader(); 
									cl3.Text = this._txthelper.getText("hdrValueInit");
									cl3.Width = 400;
									lvParams.Columns.Add(cl3);
									lvParams.Columns[1].Width = 200;
								}

								row.SubItems.Add(strValueInit);
							}

							this.lvParams.Items.Add(row);
							irow ++;


						}
					}
				}
				// FIN POUR
				this.lvParams.EndUpdate();
				this.Invalidate(true);
				this.Update();
			}

			/// <summary>
			/// Adds one tree node per category child, then recurses into it to build the nested
			/// tree. The node text is taken from the first that exists: info in the configured
			/// language, label in it, info in the default language, label in it, and finally the
			/// category id. The node's Tag holds the id.
			/// </summary>
			private void addChildrenCats(XmlNode pNode, TreeNodeCollection pcolNodes)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				XmlNodeList xnlist = pNode.SelectNodes("./category"); 
				foreach(XmlNode xnCategories in xnlist)
				{
					XmlNode xnWitness = null;
				    
					xnWitness = xnCategories.SelectSingleNode("./info/"+this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					if(xnWitness == null) {
						xnWitness = xnCategories.SelectSingleNode("./label/"+this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower());
					}
					if(xnWitness == null) {
						xnWitness = xnCategories.SelectSingleNode("./info/"+ConfigCST.CST_DICT_DEFAULT_LANG);
					}
				    if(xnWitness == null) {
				        xnWitness = xnCategories.SelectSingleNode("./label/"+ConfigCST.CST_DICT_DEFAULT_LANG);
				    }
				    // Wraps the id in an info element so that the InnerText read below works the
				    // same as for a real node.
				    if(xnWitness == null) {
				        XmlDocument xmlDoc = new XmlDocument();
				        xmlDoc.LoadXml("<info>"+xnCategories.Attributes["id"].InnerText+"</info>");
				        xnWitness = xmlDoc.DocumentElement; 
				    }
					string strInfo = xnWitness.InnerText;
					string strId = xnCategories.Attributes["id"].InnerText;
					TreeNode tvNodeCat = new TreeNode(strInfo);
					tvNodeCat.Tag = strId;
					pcolNodes.Add(tvNodeCat);
					// The node of the current category is scrolled into view and selected again
					// after each rebuild of the tree.
					if (strId == this._strCurrentCategory)
					{
						tvNodeCat.EnsureVisible();
						this.tvParams.SelectedNode = tvNodeCat;
					}
					this.addChildrenCats(xnCategories, tvNodeCat.Nodes);
				}
			}

			/// <summary>
			/// Adds a message to the tooltip strip, shows it on top of the list and marks the
			/// tooltip button as pushed.
			/// </summary>
			public void AddTipMsg(int icone, string strMessage)
			{

				if (log.IsInfoEnabled)
				{
					log.Info(MethodBase.GetCurrentMethod().Name);
				}

				this.obdelixToolTip.AddMessage(icone, strMessage);
				this.obdelixToolTip.Show();
				this.obdelixToolTip.BringToFront();
				this.btToolTip.Pushed = true;
			}

			#region ValueChanged Gestion
			/// <summary>
			/// Raised only after a dialog edit; setValue changes values without raising it.
			/// </summary>
			public event PropertyChangedEventHandler ValueChanged;
			protected virtual void OnValueChanged(PropertyChangedEventArgs e)
			{
				if (this.ValueChanged != null)
				{
					this.ValueChanged(this, e);
				}
			}
			#endregion

			#region BeforeValueChanged Gestion
			/// <summary>
			/// Raised before the edit dialog opens; a handler that sets Cancel stops the edit.
			/// </summary>
			public event CancelEventHandler BeforeValueChanged;
			protected virtual void OnBeforeValueChanged(CancelEventArgs e)
			{
				if (this.BeforeValueChanged != null)
				{
					this.BeforeValueChanged(this, e);
				}
			}
			#endregion

			public string getValue(string pstrId)
			{
				string strValue = null;

				XmlNode xnParam = this._xmlComponent.SelectSingleNode(this._strXmlPrefix + "/params/param[@id='" + pstrId + "']");
				if (xnParam != null)
				{
					strValue = xnParam.SelectSingleNode("./value_current").InnerText;
				}
				return strValue;
			}

			/// <summary>
			/// Writes the value and the changed flag, marks the control changed and rebuilds the
			/// list. Returns false, changing nothing, when the id is not found.
			/// </summary>
			public bool setValue(string pstrId, string pstrValue)
			{
				XmlNode xnParam = this._xmlComponent.SelectSingleNode(this._strXmlPrefix + "/params/param[@id='" + pstrId + "']");

				if (xnParam != null)
				{
					xnParam.SelectSingleNode("./value_current").InnerText = pstrValue;
					xnParam.SelectSingleNode("./changed").InnerText = bool.TrueString;
					this._bChanged = true;
					this.RaffraichitAffichage();
				}
				else
				{
					return false;
				}
				return true;
			}
			/// <summary>
			/// Returns every parameter id in document order with its original case, including
			/// hidden and locked ones.
			/// </summary>
			public string[] getParamsName()
			{
				ArrayList arlParamsFinal = new ArrayList();
				XmlNodeList nodes = this._xmlComponent.SelectNodes(this._strXmlPrefix + "/params/param");
				foreach (XmlNode xnParam in nodes)
				{

					arlParamsFinal.Add(xnParam.Attributes["id"].InnerText);
				}
				return (string[])arlParamsFinal.ToArray(typeof(string));
			}

		}
}
