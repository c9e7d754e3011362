/*
 * Holds the data for one menu item (text, icon, checked, enabled and separator flags) and links
 * items into a tree through parent and child references. Assigning children sets each CMenuEntry
 * child's parent to this entry, so the tree can be walked both ways. Calling Click fires the
 * Clicked event with this entry as sender. The many constructors only combine the property setters
 * with an event subscription.
 */
using System;
using System.Windows.Forms;

namespace BeldeLix.Console.Modules {
	public class CMenuEntry : IMenuEntry {

		#region Members

		protected IMenuEntry _parent;
		protected IMenuEntry[] _childs;
		protected System.Drawing.Icon _icon;
		protected bool _bchecked;
		protected bool _bSeparator;
		/// <summary>
		/// Entries start enabled, the other flags start false, and the text starts as an empty
		/// string rather than null.
		/// </summary>
		protected bool _bEnabled = true;
		protected string _strText = "";

		#endregion

		#region Constructors

		public CMenuEntry () {}

		public CMenuEntry (String pText) {
			this.Text = pText;
		}

		public CMenuEntry (System.Drawing.Icon pIcon) {
			this.MenuEntryIcon = pIcon;
		}

		public CMenuEntry (EventHandler pClickEventHandler) {
			this.Clicked += pClickEventHandler;
		}

		public CMenuEntry (IMenuEntry[] pChilds) {
			this.Childs = pChilds;
		}

		public CMenuEntry (String pText, System.Drawing.Icon pIcon) {
			this.Text = pText;
			this.MenuEntryIcon = pIcon;
		}

		public CMenuEntry (String pText, System.Drawing.Icon pIcon, EventHandler pClickEventHandler) {
			this.Text = pText;
			this.MenuEntryIcon = pIcon;
			this.Clicked += pClickEventHandler;
		}

		public CMenuEntry (String pText, System.Drawing.Icon pIcon, IMenuEntry[] pChilds) {
			this.Text = pText;
			this.MenuEntryIcon = pIcon;
			this.Childs = pChilds;
		}

		public CMenuEntry (String pText, EventHandler pClickEventHandler) {
			this.Text = pText;
			this.Clicked += pClickEventHandler;
		}

		public CMenuEntry (String pText, System.Drawing.Icon pIcon, EventHandler pClickEventHandler, IMenuEntry[] pChilds) {
			this.Text = pText;
			this.MenuEntryIcon = pIcon;
			this.Clicked += pClickEventHandler;
			this.Childs = pChilds;
		}

		public CMenuEntry (String pText, EventHandler pClickEventHandler, IMenuEntry[] pChilds) {
			this.Text = pText;
			this.Clicked += pClickEventHandler;
			this.Childs = pChilds;
		}

		/// <summary>
		/// Because of params, new CMenuEntry("File", a, b) makes a and b the children. A call with
		/// only a string binds to the single-string constructor instead, so Childs stays unset.
		/// </summary>
		public CMenuEntry (String pText, params IMenuEntry[] pChilds) {
			this.Text = pText;
			this.Childs = pChilds;
		}

		public CMenuEntry (System.Drawing.Icon pIcon, EventHandler pClickEventHandler) {
			this.MenuEntryIcon = pIcon;
			this.Clicked += pClickEventHandler;
		}

		public CMenuEntry (System.Drawing.Icon pIcon, IMenuEntry[] pChilds) {
			this.MenuEntryIcon = pIcon;
			this.Childs = pChilds;
		}

		public CMenuEntry (EventHandler pClickEventHandler, IMenuEntry[] pChilds) {
			this.Clicked += pClickEventHandler;
			this.Childs = pChilds;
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

		public virtual IMenuEntry Parent {
			get {
				return this._parent;
			}
			set {
				this._parent = value;
			}
		}
		public virtual IMenuEntry[] Childs {
			get {
				return this._childs;
			}
			// Children that are not CMenuEntry fail the cast, and null elements fail on the Parent
			// assignment. The empty catch skips both, so those children get no parent link. A null
			// array is iterated outside the try and throws.
			set {
				this._childs = value;
				foreach (IMenuEntry m in this._childs) {
					try {
						((CMenuEntry) m).Parent = this;
					} catch {}
				}
			}
		}

		public virtual System.Drawing.Icon MenuEntryIcon {
			get {
				return this._icon;
			}
			set {
				this._icon = value;
			}
		}

		public virtual bool Checked {
			get {
				return this._bchecked;
			}
			set {
				this._bchecked = value;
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

		public virtual string Text {
			get {
				return this._strText;
			}
			set {
				this._strText = value;
			}
		}

		#endregion

		#region IMenuEntry implementation

		/// <summary>
		/// Reads through the virtual Separator property, so a subclass that overrides Separator
		/// also changes this result.
		/// </summary>
		public virtual bool isSeparator () {
			return this.Separator;
		}

		public virtual void Click () {
			this.OnClicked(EventArgs.Empty);
		}

		#endregion

		#region Custom code

		public event EventHandler Clicked;
		/// <summary>
		/// The null check makes Click do nothing when no handler has subscribed.
		/// </summary>
		protected virtual void OnClicked (EventArgs e) {
			if (this.Clicked != null) this.Clicked (this, e);
		}

		#endregion

	}
}
