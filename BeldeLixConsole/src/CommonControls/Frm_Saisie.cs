/*
 * A modal dialog that edits one parameter, described by two XML nodes: the parameter node supplies
 * the label, info and current value, and the data type node supplies the type code and optional
 * rules. The constructor loads resources and texts, hides every input control and wires the
 * events. On Load, initSaisie shows the control that fits the type code, records the rules in
 * fields, and builds the syntax help. Key filtering and validation read those same fields.
 * btOk_Click, or Enter in the text box, stores the result that StrValue returns and sets
 * DialogResult to OK, which closes the modal form.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.CommonControls
{
	/// <summary>
	/// Cette classe contient la boîte de dialogue de modification des paramètres
	/// </summary>
	public class Frm_Saisie : Form
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		private Config _cfgConfig;
		private ITrace _traceHelper;
		private IText _txtHelper;
		private string _strId;
		private string _strLangDef;
		private string _strLangModule;
		/// <summary>
		/// strType to strFormat are filled by initSaisie from children of the data type node. Each
		/// one stays null when its node is absent, and the help text, key filtering and validation
		/// all test them for null.
		/// </summary>
		private string strType;
		private string strMax;
		private string strMin;
		private string strCasing;
		private string strMaxLength;
		private string strLikeCar;
		private string strPwdcar;
		private string strParamName;
		private string strFormat;
		/// <summary>
		/// Stays null until a validation path assigns it, so a caller should only read StrValue
		/// after DialogResult.OK.
		/// </summary>
		private string _strValue;
		private XmlNode _nodeParam;
		private XmlNode _nodeDataType;
		private System.ComponentModel.IContainer components;
		private Panel panel1;
		private ComboBox comboBox1;
		private Label label2;
		private Label label1;
		private PictureBox pictureBox1;
		private CheckBox checkBox1;
		private Button btnBrowse;
		private ComboBox comboBox2;
		private TextBox tbValeur;
		private Button btOk;
		private Button btCancel;
		private GroupBox groupBox1;
		private Label description;
		private Label titre;
		private PictureBox icone;
		private Panel panelfond;
		private bool txtBoxJustEntered;

		public string StrValue
		{
			get { return _strValue; }
		}

		public Frm_Saisie()
		{
			InitializeComponent();
		}

		/// <summary>
		/// The parameterless constructor builds the controls first, so every control used below
		/// already exists.
		/// </summary>
		public Frm_Saisie(XmlNode pxmlNodeParam, XmlNode pxmlNodeDataType, string pstrId, Config pConfig) : this()
		{
			_strId = pstrId;
			_cfgConfig = pConfig;
			_traceHelper = _cfgConfig.MODULETRACE;
			_txtHelper = RessourceHelper.getText(_cfgConfig);
			_nodeParam = pxmlNodeParam;
			_nodeDataType = pxmlNodeDataType;

			Icon = (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "beldelix.ico", _cfgConfig);
			panelfond.BackgroundImage = (Image)RessourceHelper.getResource(ResourceTypes.IMAGE, "fond_dialog.jpg", _cfgConfig);
			icone.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "importfld32.ico", _cfgConfig)).ToBitmap();
			icone.BackColor = Color.Transparent;
			this.Text = _txtHelper.getText("titEditParam");
			titre.BackColor = Color.Transparent;
			description.BackColor = Color.Transparent;
			pictureBox1.Image = ((Icon)RessourceHelper.getResource(ResourceTypes.ICON, "info32.ico", _cfgConfig)).ToBitmap();
			checkBox1.Text = _txtHelper.getText("tipSaisieSyntax");
			btnBrowse.Text = _txtHelper.getText("btnBrowse");
			checkBox1.Click += new EventHandler(checkbox1_CheckedChanged);

			// At 175 pixels the lower help panel (placed at y 145) is clipped off.
			// checkbox1_CheckedChanged switches between this height and 293.
			this.Height = 175;
			groupBox1.Visible = false;
			comboBox1.Visible = false;
			tbValeur.Visible = false;
			btnBrowse.Visible = false;
			comboBox2.Visible = false;

			btOk.Text = _txtHelper.getText("btnOk");
			btCancel.Text = _txtHelper.getText("btnCancel");

			// Both fields start from the same configured language. Only _strLangDef is moved to a
			// fallback, so getOptionText can still try the configured language first.
			_strLangModule = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower();
			_strLangDef = _cfgConfig.getValue(_cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_LANG_KEY)).ToLower();
			// Fallback order is the configured language, then eng, then fra. fra is not checked,
			// so the parameter node needs a label in one of the three.
			if (_nodeParam.SelectSingleNode("./label/" + _strLangDef) == null)
			{
				_strLangDef = "eng";
				if (_nodeParam.SelectSingleNode("./label/" + _strLangDef) == null)
				{
					_strLangDef = "fra";
				}
			}
			// The info child is looked up in the language picked for the label and must exist
			// there too.
			titre.Text = _nodeParam.SelectSingleNode("./label/" + _strLangDef).InnerText;
			description.Text = _nodeParam.SelectSingleNode("./info/" + _strLangDef).InnerText;

			// initSaisie runs on Load, after construction, so the shown control and the help text
			// reflect the type code at display time.
			Load += new EventHandler(frmSaisir_Load);
			btOk.Click += new EventHandler(btOk_Click);
			btnBrowse.Click += new EventHandler(btnBrowse_click);
			tbValeur.KeyPress += new KeyPressEventHandler(tbValeur_Keypress);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.icone = new System.Windows.Forms.PictureBox();
			this.titre = new System.Windows.Forms.Label();
			this.description = new System.Windows.Forms.Label();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.btCancel = new System.Windows.Forms.Button();
			this.btOk = new System.Windows.Forms.Button();
			this.panelfond = new System.Windows.Forms.Panel();
			this.tbValeur = new System.Windows.Forms.TextBox();
			this.comboBox1 = new System.Windows.Forms.ComboBox();
			this.btnBrowse = new System.Windows.Forms.Button();
			this.checkBox1 = new System.Windows.Forms.CheckBox();
			this.comboBox2 = new System.Windows.Forms.ComboBox();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.panel1 = new System.Windows.Forms.Panel();
			this.panelfond.SuspendLayout();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// icone
			// 
			this.icone.BackColor = System.Drawing.Color.Transparent;
			this.icone.Location = new System.Drawing.Point(16, 16);
			this.icone.Name = "icone";
			this.icone.Size = new System.Drawing.Size(32, 32);
			this.icone.TabIndex = 1;
			this.icone.TabStop = false;
			// 
			// titre
			// 
			this.titre.BackColor = System.Drawing.Color.Transparent;
			this.titre.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold);
			this.titre.ForeColor = System.Drawing.Color.White;
			this.titre.Location = new System.Drawing.Point(64, 14);
			this.titre.Name = "titre";
			this.titre.Size = new System.Drawing.Size(330, 16);
			this.titre.TabIndex = 2;
			this.titre.Text = "label1";
			// 
			// description
			// 
			this.description.BackColor = System.Drawing.Color.Transparent;
			this.description.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.description.ForeColor = System.Drawing.Color.White;
			this.description.Location = new System.Drawing.Point(62, 34);
			this.description.Name = "description";
			this.description.Size = new System.Drawing.Size(330, 32);
			this.description.TabIndex = 3;
			this.description.AutoSize = false;
			this.description.AutoEllipsis = true;
			this.description.Text = "label2";
			// 
			// groupBox1
			// 
			this.groupBox1.Location = new System.Drawing.Point(0, 140);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.groupBox1.Size = new System.Drawing.Size(400, 3);
			this.groupBox1.TabIndex = 8;
			this.groupBox1.TabStop = false;
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btCancel.Location = new System.Drawing.Point(210, 108);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 24);
			this.btCancel.TabIndex = 11;
			this.btCancel.Text = "button1";
			// 
			// btOk
			// 
			this.btOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btOk.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btOk.Location = new System.Drawing.Point(296, 108);
			this.btOk.Name = "btOk";
			this.btOk.Size = new System.Drawing.Size(80, 24);
			this.btOk.TabIndex = 12;
			this.btOk.Text = "button2";
			// 
			// panelfond
			// 
			this.panelfond.Controls.Add(this.description);
			this.panelfond.Controls.Add(this.titre);
			this.panelfond.Controls.Add(this.icone);
			this.panelfond.Location = new System.Drawing.Point(0, 0);
			this.panelfond.Name = "panelfond";
			this.panelfond.Size = new System.Drawing.Size(400, 72);
			this.panelfond.TabIndex = 16;
			// 
			// tbValeur
			// 
			this.tbValeur.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tbValeur.Location = new System.Drawing.Point(7, 79);
			this.tbValeur.Name = "tbValeur";
			this.tbValeur.Size = new System.Drawing.Size(384, 20);
			this.tbValeur.TabIndex = 0;
			// 
			// comboBox1
			// 
			this.comboBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.comboBox1.Location = new System.Drawing.Point(7, 79);
			this.comboBox1.Name = "comboBox1";
			this.comboBox1.Size = new System.Drawing.Size(384, 21);
			this.comboBox1.TabIndex = 0;
			// 
			// btnBrowse
			// 
			this.btnBrowse.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnBrowse.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btnBrowse.Location = new System.Drawing.Point(296, 79);
			this.btnBrowse.Name = "btnBrowse";
			this.btnBrowse.Size = new System.Drawing.Size(100, 21);
			this.btnBrowse.TabIndex = 19;
			this.btnBrowse.Text = "button1";
			// 
			// checkBox1
			// 
			this.checkBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.checkBox1.Location = new System.Drawing.Point(6, 108);
			this.checkBox1.Name = "checkBox1";
			this.checkBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.checkBox1.Size = new System.Drawing.Size(200, 21);
			this.checkBox1.TabIndex = 20;
			this.checkBox1.Text = "checkBox1";
			// 
			// comboBox2
			// 
			this.comboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.comboBox2.Location = new System.Drawing.Point(7, 79);
			this.comboBox2.Name = "comboBox2";
			this.comboBox2.Size = new System.Drawing.Size(384, 21);
			this.comboBox2.TabIndex = 24;
			// 
			// pictureBox1
			// 
			this.pictureBox1.Location = new System.Drawing.Point(16, 16);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(32, 32);
			this.pictureBox1.TabIndex = 21;
			this.pictureBox1.TabStop = false;
			// 
			// label1
			// 
			this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label1.Location = new System.Drawing.Point(61, 7);
			this.label1.Name = "label1";
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Size = new System.Drawing.Size(155, 98);
			this.label1.TabIndex = 22;
			this.label1.Text = "label1";
			// 
			// label2
			// 
			this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label2.Location = new System.Drawing.Point(224, 7);
			this.label2.Name = "label2";
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Size = new System.Drawing.Size(155, 98);
			this.label2.TabIndex = 23;
			this.label2.Text = "label2";
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.label2);
			this.panel1.Controls.Add(this.pictureBox1);
			this.panel1.Controls.Add(this.label1);
			this.panel1.Location = new System.Drawing.Point(0, 145);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(400, 115);
			this.panel1.TabIndex = 26;
			// 
			// Frm_Saisie
			// 
			this.ClientSize = new System.Drawing.Size(400, 261);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.comboBox1);
			this.Controls.Add(this.checkBox1);
			this.Controls.Add(this.btnBrowse);
			this.Controls.Add(this.comboBox2);
			this.Controls.Add(this.tbValeur);
			this.Controls.Add(this.btOk);
			this.Controls.Add(this.btCancel);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.panelfond);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "Frm_Saisie";
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
			this.Text = "Frm_ImpFold";
			this.panelfond.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private void frmSaisir_Load(object sender, EventArgs e)
		{
			initSaisie();
		}

		private void checkbox1_CheckedChanged(object sender, EventArgs e)
		{
			// Layout is suspended so the height change and the two visibility changes are applied
			// in one pass.
			this.SuspendLayout();
			if (checkBox1.Checked)
			{
				this.Height = 293;
				groupBox1.Visible = true;
				panel1.Visible = true;
			}
			else
			{
				this.Height = 175;
				groupBox1.Visible = false;
				panel1.Visible = false;
			}
			this.ResumeLayout(true);
		}

		private void frm_VisibleChanged(object sender, EventArgs e)
		{
		}

		private void txtBox1_GotFocus(object sender, EventArgs e)
		{
			txtBoxJustEntered = true;
			tbValeur.SelectAll();
		}

		private void txtBox1_MouseDown(object sender, MouseEventArgs e)
		{
			if (txtBoxJustEntered)
			{
				txtBoxJustEntered = false;
				tbValeur.SelectAll();
			}
		}

		/// <summary>
		/// Prépare le contrôle de saisie selon le type de donnée du paramètre
		/// </summary>
		public void initSaisie()
		{
			// The type child is required. An unknown code matches no case, leaves every input
			// hidden, and only the help text is built.
			strType = _nodeDataType.SelectSingleNode("type").InnerText;
			string[] parts;

			switch (strType)
			{
				case "A":
					try
					{
						// Each optional child is read in its own try: a missing node makes
						// InnerText throw on null, the catch swallows it, and the field stays
						// null.
						strCasing = _nodeDataType.SelectSingleNode("casing").InnerText;
						if (string.Compare(strCasing, "lower", true) == 0)
						{
							tbValeur.CharacterCasing = CharacterCasing.Lower;
						}
						else if (string.Compare(strCasing, "upper", true) == 0)
						{
							tbValeur.CharacterCasing = CharacterCasing.Upper;
						}
						else
						{
							tbValeur.CharacterCasing = CharacterCasing.Normal;
						}
					}
					catch
					{
					}
					try
					{
						strLikeCar = _nodeDataType.SelectSingleNode("like").InnerText;
					}
					catch
					{
					}
					try
					{
						// Format is split on ':' and the last character of the second part is
						// dropped. For example "[*:20]" gives "[*" and "20]", so the maximum
						// length is 20.
						strFormat = _nodeDataType.SelectSingleNode("format").InnerText;
						parts = strFormat.Split(new char[] { ':' });
						strMaxLength = parts[1].Substring(0, parts[1].Length - 1);
						tbValeur.MaxLength = int.Parse(strMaxLength);
					}
					catch
					{
					}
					try
					{
						// The password character is the second character of the first part, '*' in
						// "[*:20]". When that part has one character, indexing the empty result
						// throws, the catch swallows it, and strPwdcar is left as "".
						parts = strFormat.Split(new char[] { ':' });
						strPwdcar = parts[0].Substring(1);
						tbValeur.PasswordChar = strPwdcar.ToCharArray()[0];
					}
					catch
					{
					}
					tbValeur.Visible = true;
					// The value_current child is required by every case.
					tbValeur.Text = _nodeParam.SelectSingleNode("./value_current").InnerText;
					tbValeur.Focus();
					tbValeur.Select(0, tbValeur.Text.Length);
					tbValeur.Focus();
					break;

				case "L":
					try
					{
						strMax = _nodeDataType.SelectSingleNode("max").InnerText;
					}
					catch
					{
					}
					try
					{
						strMin = _nodeDataType.SelectSingleNode("min").InnerText;
					}
					catch
					{
					}
					tbValeur.Visible = true;
					tbValeur.Text = _nodeParam.SelectSingleNode("./value_current").InnerText;
					tbValeur.Focus();
					tbValeur.Select(0, tbValeur.Text.Length);
					break;

				case "M":
					comboBox2.Visible = true;
					comboBox2.Focus();
					XmlNodeList listOptions = _nodeDataType.SelectNodes("./option");
					// With no option there is nothing to select, so OK is disabled.
					if (listOptions.Count == 0)
					{
						btOk.Enabled = false;
					}
					foreach (XmlNode nodeOption in listOptions)
					{
						string strOptValue = nodeOption.Attributes["value"].InnerText;
						string strOptText = getOptionText(nodeOption);
						OptionItem item = new OptionItem(strOptText, strOptValue);
						comboBox2.Items.Add(item);
						// Options are matched to the trimmed current value by their value
						// attribute, not by their text. Each option needs a value attribute.
						string strCurrent = _nodeParam.SelectSingleNode("./value_current").InnerText.Trim();
						if (strCurrent == strOptValue)
						{
							comboBox2.SelectedItem = item;
						}
					}
					break;

				case "ME":
					try
					{
						strCasing = _nodeDataType.SelectSingleNode("casing").InnerText;
					}
					catch
					{
					}
					try
					{
						strLikeCar = _nodeDataType.SelectSingleNode("like").InnerText;
					}
					catch
					{
					}
					try
					{
						strFormat = _nodeDataType.SelectSingleNode("format").InnerText;
						parts = strFormat.Split(new char[] { ':' });
						strMaxLength = parts[1].Substring(0, parts[1].Length - 1);
						// Casing and allowed characters are only recorded for this type. Only the
						// maximum length is applied to the editable combo.
						comboBox1.MaxLength = int.Parse(strMaxLength);
					}
					catch
					{
					}
					comboBox1.Visible = true;
					comboBox1.Focus();
					XmlNodeList listOptionsEdit = _nodeDataType.SelectNodes("./option");
					foreach (XmlNode nodeOption in listOptionsEdit)
					{
						string strOptValue = nodeOption.Attributes["value"].InnerText;
						string strOptText = getOptionText(nodeOption);
						comboBox1.Items.Add(new OptionItem(strOptText, strOptValue));
					}
					string strCurrentValue = _nodeParam.SelectSingleNode("./value_current").InnerText.Trim();
					// The current value is typed into the editable part, so it shows even when no
					// option matches it.
					if (strCurrentValue != "")
					{
						comboBox1.SelectedText = strCurrentValue;
						comboBox1.Select(0, strCurrentValue.Length);
					}
					break;

				case "DP":
					try
					{
						strCasing = _nodeDataType.SelectSingleNode("casing").InnerText;
					}
					catch
					{
					}
					try
					{
						strLikeCar = _nodeDataType.SelectSingleNode("like").InnerText;
					}
					catch
					{
					}
					try
					{
						strFormat = _nodeDataType.SelectSingleNode("format").InnerText;
						parts = strFormat.Split(new char[] { ':' });
						strMaxLength = parts[1].Substring(0, parts[1].Length - 1);
						tbValeur.MaxLength = int.Parse(strMaxLength);
					}
					catch
					{
					}
					tbValeur.Visible = true;
					tbValeur.Focus();
					tbValeur.Text = _nodeParam.SelectSingleNode("./value_current").InnerText;
					tbValeur.Select(0, tbValeur.Text.Length);
					tbValeur.Focus();
					break;

				case "LP":
					try
					{
						strCasing = _nodeDataType.SelectSingleNode("casing").InnerText;
					}
					catch
					{
					}
					try
					{
						strLikeCar = _nodeDataType.SelectSingleNode("like").InnerText;
					}
					catch
					{
					}
					try
					{
						strFormat = _nodeDataType.SelectSingleNode("format").InnerText;
						parts = strFormat.Split(new char[] { ':' });
						strMaxLength = parts[1].Substring(0, parts[1].Length - 1);
						tbValeur.MaxLength = int.Parse(strMaxLength);
					}
					catch
					{
					}
					tbValeur.Visible = true;
					tbValeur.Focus();
					// Narrowing the box frees room for the browse button placed at x 296.
					tbValeur.Width = 280;
					tbValeur.Text = _nodeParam.SelectSingleNode("./value_current").InnerText;
					tbValeur.Select(0, tbValeur.Text.Length);
					btnBrowse.Visible = true;
					break;
			}

			// Aide sur la syntaxe de saisie
			string strInfos = "";
			string strRules = "";

			// Every line is built as "." + localized label + value. Type, length and bounds go to
			// label1, and allowed characters, casing and masking go to label2.
			strInfos = strInfos + "." + _txtHelper.getText("tipType") + " " + strType + "\n\r";
			if (strMaxLength != null)
			{
				strInfos = strInfos + "." + _txtHelper.getText("tipCarMax") + " " + strMaxLength + "\n\r";
			}
			if (strMin != null)
			{
				strInfos = strInfos + "." + _txtHelper.getText("tipMin") + " " + strMin + "\n\r";
			}
			if (strMax != null)
			{
				strInfos = strInfos + "." + _txtHelper.getText("tipMax") + " " + strMax + "\n\r";
			}
			if (strLikeCar != null)
			{
				strRules = strRules + "." + _txtHelper.getText("tipAllowedCar") + " " + strLikeCar + "\r\n";
			}
			if (strCasing != null)
			{
				strRules = strRules + "." + _txtHelper.getText("tipCasse") + " " + strCasing + "\r\n";
			}
			// An empty strPwdcar, left when no password character could be read, counts as no
			// masking.
			if (strPwdcar != null && strPwdcar != "")
			{
				strRules = strRules + "." + _txtHelper.getText("tipCryptage") + " " + _txtHelper.getText("motYes") + "\r\n";
			}
			else
			{
				strRules = strRules + "." + _txtHelper.getText("tipCryptage") + " " + _txtHelper.getText("motNo") + "\r\n";
			}

			label1.Text = strInfos;
			label2.Text = strRules;
			ToolTip tip = new ToolTip();
			tip.SetToolTip(checkBox1, strInfos + strRules);
		}

		private string getOptionText(XmlNode nodeOption)
		{
			// Text is tried in the configured language, then the language chosen for the label,
			// then eng, then fra. Without any of these the option shows an empty string.
			if (nodeOption.SelectSingleNode("./" + _strLangModule) != null)
			{
				return nodeOption.SelectSingleNode("./" + _strLangModule).InnerText;
			}
			if (nodeOption.SelectSingleNode("./" + _strLangDef) != null)
			{
				return nodeOption.SelectSingleNode("./" + _strLangDef).InnerText;
			}
			if (nodeOption.SelectSingleNode("./eng") != null)
			{
				return nodeOption.SelectSingleNode("./eng").InnerText;
			}
			if (nodeOption.SelectSingleNode("./fra") != null)
			{
				return nodeOption.SelectSingleNode("./fra").InnerText;
			}
			return "";
		}

		public bool valideSaisie()
		{
			// Only type L is checked here. Every other type is accepted as is.
			if (strType == "L")
			{
				if (tbValeur.Text != "")
				{
					int intValeur = 0;
					// Bounds force a numeric value. With no min or max, any text is accepted and
					// intValeur stays 0.
					if ((strMin != null || strMax != null) && !int.TryParse(tbValeur.Text, out intValeur))
					{
						return false;
					}
					// With min "1" and max "10", the text "12" fails at the max test and "0" at
					// the min test, and returning false keeps the dialog open. A non-numeric min
					// or max makes int.Parse throw.
					if (strMin != null && int.Parse(strMin) > intValeur)
					{
						return false;
					}
					if (strMax != null && int.Parse(strMax) < intValeur)
					{
						return false;
					}
					_strValue = tbValeur.Text;
					DialogResult = DialogResult.OK;
				}
				else
				{
					// An empty value closes the dialog without touching _strValue. btOk_Click then
					// sets it to "", but Enter leaves it unchanged.
					DialogResult = DialogResult.OK;
				}
			}
			else
			{
				// For M and ME this holds the hidden text box content until btOk_Click replaces it
				// with the combo value.
				_strValue = tbValeur.Text;
				DialogResult = DialogResult.OK;
			}
			return true;
		}

		public void btOk_Click(object sender, EventArgs e)
		{
			// Because DialogResult is already OK at this point, the assignments below happen just
			// before the form closes.
			if (!valideSaisie())
			{
				return;
			}

			if (strType == "L")
			{
				_strValue = tbValeur.Text;
			}
			else if (strType == "A" || strType == "DP" || strType == "LP")
			{
				_strValue = tbValeur.Text;
			}
			else if (strType == "ME")
			{
				// All combo items are OptionItem, so the cast holds. A value typed without picking
				// an item is kept as trimmed text.
				OptionItem item = (OptionItem)comboBox1.SelectedItem;
				if (item != null)
				{
					_strValue = item.StrValue;
				}
				else
				{
					_strValue = comboBox1.Text.Trim();
				}
			}
			else if (strType == "M")
			{
				// The combo is a drop-down list, so nothing selected means no value at all.
				OptionItem item = (OptionItem)comboBox2.SelectedItem;
				if (item != null)
				{
					_strValue = item.StrValue;
				}
				else
				{
					_strValue = null;
				}
			}
		}

		private static bool isAllowedChar(char c, string strLike)
		{
			// Dots get a backslash, then every backslash is doubled (including those just added),
			// slashes are escaped and commas removed. The pattern is unanchored, so the character
			// only has to match somewhere: "[a-z,0-9]" becomes "[a-z0-9]", which accepts 'b'. An
			// invalid result makes Regex.IsMatch throw.
			return Regex.IsMatch(Convert.ToString(c), strLike.Replace(".", "\\.").Replace("\\", "\\\\").Replace("/", "\\/").Replace(",", ""));
		}

		public void tbValeur_Keypress(object sender, KeyPressEventArgs e)
		{
			int intKey = e.KeyChar;
			// Enter validates and is marked handled, so the text box does not beep or insert it.
			if (intKey == 13)
			{
				valideSaisie();
				e.Handled = true;
				return;
			}
			// Ctrl+C, retour arrière, Ctrl+V
			if (intKey == 3 || intKey == 8 || intKey == 22)
			{
				return;
			}

			// Only the keys 0 to 9 pass. A minus sign or other text can only arrive by pasting,
			// and valideSaisie then rejects it when bounds are set.
			if (strType == "L")
			{
				if (intKey < 48 || intKey > 57)
				{
					e.Handled = true;
				}
				return;
			}

			if (strType == "A" || strType == "DP" || strType == "LP")
			{
				if (strCasing == "upper")
				{
					if (char.IsLetter(e.KeyChar) && !char.IsUpper(e.KeyChar))
					{
						// A converted letter returns before the allowed-character test, so casing
						// wins over the like pattern for letters.
						e.KeyChar = char.ToUpper(e.KeyChar);
						return;
					}
					if (strLikeCar != null && !isAllowedChar(e.KeyChar, strLikeCar))
					{
						e.Handled = true;
					}
				}
				else if (strCasing == "lower")
				{
					if (char.IsLetter(e.KeyChar) && !char.IsLower(e.KeyChar))
					{
						e.KeyChar = char.ToLower(e.KeyChar);
						return;
					}
					if (strLikeCar != null && !isAllowedChar(e.KeyChar, strLikeCar))
					{
						e.Handled = true;
					}
				}
				else if (strLikeCar != null && !isAllowedChar(e.KeyChar, strLikeCar))
				{
					e.Handled = true;
				}
			}
		}

		public void btnBrowse_click(object sender, EventArgs e)
		{
			FolderBrowserDialog dlg = new FolderBrowserDialog();
			dlg.RootFolder = Environment.SpecialFolder.MyComputer;
			dlg.ShowNewFolderButton = true;
			// Cancelling the folder dialog keeps the current text.
			if (dlg.ShowDialog() == DialogResult.OK)
			{
				tbValeur.Text = dlg.SelectedPath;
			}
		}

		public void comboBox1_Keypress(object sender, KeyPressEventArgs e)
		{
			int intKey = e.KeyChar;
			if (intKey == 13)
			{
				valideSaisie();
				return;
			}
			if (intKey == 3 || intKey == 8 || intKey == 22)
			{
				return;
			}
			if (strLikeCar != null && !isAllowedChar(e.KeyChar, strLikeCar))
			{
				e.Handled = true;
			}
		}

		/// <summary>
		/// Élément de liste associant un libellé à une valeur
		/// </summary>
		public class OptionItem
		{
			private string _strText;
			private string _strValue;

			public OptionItem(string pstrText, string pstrValue)
			{
				_strText = pstrText;
				_strValue = pstrValue;
			}

			public string StrText
			{
				get { return _strText; }
				set { _strText = value; }
			}

			public string StrValue
			{
				get { return _strValue; }
				set { _strValue = value; }
			}

			public override string ToString()
			{
				// The ComboBox shows ToString, so users see the text while btOk_Click reads
				// StrValue.
				return StrText;
			}
		}
	}
}
