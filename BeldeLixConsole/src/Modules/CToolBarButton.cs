/*
 * Holds the state of one toolbar button (text, tooltip, icon, style, and enabled, pushed and
 * separator flags) behind virtual properties. It raises Clicked when Click is called. The
 * constructors only combine setting Icon with subscribing a click handler.
 */
using System;
using System.Windows.Forms;

namespace BeldeLix.Console.Modules {
	public class CToolBarButton : IToolBarButton {

		#region Members

		protected bool _bPushed;
		protected bool _bSeparator;
		protected bool _bEnabled = true;
		protected System.Drawing.Icon _ico;
		protected string _strToolTipText = "";
		protected string _strText = "";
		/// <summary>
		/// By default a button is enabled, not pushed and not a separator, uses the plain
		/// push-button style, and has empty text and tooltip.
		/// </summary>
		protected ToolBarButtonStyle _buttonStyle = System.Windows.Forms.ToolBarButtonStyle.PushButton;

		#endregion

		#region Constructors

		public CToolBarButton () {}

		public CToolBarButton (System.Drawing.Icon pIcon) {
			this.Icon = pIcon;
		}

		public CToolBarButton (EventHandler pClickEventHandler) {
			this.Clicked += pClickEventHandler;
		}

		public CToolBarButton (System.Drawing.Icon pIcon, EventHandler pClickEventHandler) {
			this.Icon = pIcon;
			this.Clicked += pClickEventHandler;
		}

		#endregion

		#region Property Access

		public virtual bool Separator {
			get {
				return this._bSeparator;
			}
			set {
				this._bSeparator = value;
			}
		}

		public virtual bool Enabled {
			get {
				return this._bEnabled;
			}
			set {
				this._bEnabled = value;
			}
		}

		public virtual bool Pushed {
			get {
				return this._bPushed;
			}
			set {
				this._bPushed = value;
			}
		}

		public virtual string ToolTipText {
			get {
				return this._strToolTipText;
			}
			set {
				this._strToolTipText = value;
			}
		}

		public virtual string Text {
			get {
				return this._strText;
			}
			set {
				this._strText = value;
			}
		}

		public virtual System.Drawing.Icon Icon {
			get {
				return this._ico;
			}
			set {
				this._ico = value;
			}
		}

		public virtual ToolBarButtonStyle Style {
			get {
				return this._buttonStyle;
			}
			set {
				this._buttonStyle = value;
			}
		}

		#endregion

		#region IToolBarButton implementation

		/// <summary>
		/// Raises Clicked with empty event args and this button as sender. It does not check
		/// Enabled or Pushed first.
		/// </summary>
		public virtual void Click () {
			this.OnClicked(EventArgs.Empty);
		}

		public virtual bool isSeparator () {
			return this.Separator;
		}

		#endregion

		#region Custom code

		public event EventHandler Clicked;
		/// <summary>
		/// Subclasses can override this to act before the event or instead of it. Without
		/// subscribers nothing happens.
		/// </summary>
		protected virtual void OnClicked (EventArgs e) {
			if (this.Clicked != null) this.Clicked (this, e);
		}

		#endregion
		
	}
}
