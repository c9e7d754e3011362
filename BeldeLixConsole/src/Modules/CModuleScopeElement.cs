using System;
using System.ComponentModel;
using System.Drawing;

namespace BeldeLix.Console.Modules {
	/// <summary>
	/// One node of a module's scope tree. The console calls the moduleScopeElement* methods when
	/// the user acts on the node; Select and DoubleClick pass them on to the module.
	/// </summary>
	public class CModuleScopeElement : IModuleScopeElement {

		#region Members

		protected IModuleScopeElement _parent;
		protected IModuleScopeElement[] _childs;
		protected Icon _icon;
		protected string _strText = "";
		protected bool _bExpanded;
		protected object _tag;

		#endregion

		#region Constructors

		public CModuleScopeElement () {}

		public CModuleScopeElement (string pText) {
			this.ElementText = pText;
		}

		public CModuleScopeElement (string pText, Icon pIcon) {
			this.ElementText = pText;
			this.ElementIcon = pIcon;
		}

		#endregion

		#region Property Access

		public virtual IModuleScopeElement Parent {
			get { return _parent; }
			set { _parent = value; }
		}

		/// <summary>
		/// Children that are CModuleScopeElement get this element as Parent; null means a leaf.
		/// </summary>
		public virtual IModuleScopeElement[] Childs {
			get { return _childs; }
			set {
				_childs = value;
				if (_childs == null) return;
				foreach (IModuleScopeElement e in _childs) {
					CModuleScopeElement child = e as CModuleScopeElement;
					if (child != null) child.Parent = this;
				}
			}
		}

		public virtual Icon ElementIcon {
			get { return _icon; }
			set { _icon = value; }
		}

		public virtual string ElementText {
			get { return _strText; }
			set { _strText = value; }
		}

		public virtual bool Expanded {
			get { return _bExpanded; }
			set { _bExpanded = value; }
		}

		public virtual object Tag {
			get { return _tag; }
			set { _tag = value; }
		}

		#endregion

		#region IModuleScopeElement implementation

		public virtual bool moduleScopeElementCollapse () {
			Expanded = false;
			return true;
		}

		public virtual bool moduleScopeElementExpand () {
			Expanded = true;
			return true;
		}

		/// <summary>
		/// A Select handler that sets Cancel refuses the selection.
		/// </summary>
		public virtual bool moduleScopeElementSelect () {
			CancelEventArgs e = new CancelEventArgs();
			if (this.Select != null) this.Select(this, e);
			return !e.Cancel;
		}

		public virtual void moduleScopeElementUnSelected () {
		}

		public virtual void moduleScopeElementDoubleClick () {
			if (this.DoubleClick != null) this.DoubleClick(this, EventArgs.Empty);
		}

		#endregion

		public event CancelEventHandler Select;
		public event EventHandler DoubleClick;
	}
}
