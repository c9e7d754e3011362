/*
 * Models installed components and configured solutions, and converts them to and from XML.
 * CAdxInstall reads each module element of an install document and asks CAdxComponentFactory for
 * an instance of the class registered under the element's family attribute. That instance parses
 * its own copy of the element, and CAdxInstall keeps it in a CAdxComponentList.
 * CAdxComponentFactory holds one static name-to-type table shared by all callers and creates
 * instances by reflection, passing the Config to their constructor. CAdxSolutionList does the same
 * for solution definitions, keyed by name, and writes them back as a solutions document.
 */
#region using

using System;
using System.IO;
using System.Xml;
using System.Collections;

using BeldeLix.Console.Resources.Configuration;


#endregion

namespace BeldeLix.Console.AdxComponents {
  #region IAdxComponent
  /// <summary>
  /// Describes an lornetro component that is linked a to a solution config file.
  /// </summary>
  public interface IAdxComponent {
    string Name { get; set; }
    string Type { get; set; }
    string Family { get; set; }
    string Path { get; set; }
    string Version { get; set; }
    string ServerName { get; set; }

    CAdxComponentStatus Status { get; set; }
    IAdxSolution Solution { get; set; }
    CAdxInstall AdxInstall { get; set; }

    // dictionnary functions
    // for storing key<->value in memory only
    bool dictionnaryAdd(string pstrKey, string pstrValue);
    bool dictionnarySet(string pstrKey, string pstrValue);
    string dictionnaryGet(string pstrKey);
    bool dictionnaryClear();
    bool dictionnaryContainsKey(string pstrKey);
    bool dictionnaryRemove(string pstrKey);
    ICollection dictionnaryKeys();

    /// <summary>
    /// convert the object to xml
    /// </summary>
    /// <returns>the xml representation of the object</returns>
    XmlDocument toXml();
    /// <summary>
    /// converts xml to object
    /// </summary>
    /// <param name="pxmlNode">the xml node representing the object</param>
    /// <returns>the object descendant</returns>
    IAdxComponent fromXml(XmlDocument pxmlNode);
  }
#endregion

#region IAdxSolution
  /// <summary>
  /// represents the adxSolutions details, and handles their management
  /// </summary>
  public interface IAdxSolution {

    // building from xml
    /// <summary>
    /// Creates an IAdxSolution from its definition input file.
    /// </summary>
    /// <param name="pxmlDef">The document containing the definition in xml format.</param>
    /// <returns>The solution object for further processing</returns>
    IAdxSolution fromXmlDef(XmlDocument pxmlDef);

    IAdxSolution fromXml(XmlDocument pxml);
    // convert to xml
    XmlDocument toXml();
    XmlDocument toXmlDef();
    IAdxSolution refresh();

    #region ATTRIBUTES
    string Name { get; set; }
    string Type { get; set; }
    string ConfigPath { get; set; }
    string Server { get; set; }
    string Comment { get; set; }
    string Label { get; set; }

    IAdxComponent ComponentDatabase { get; set; }
    IAdxComponent ComponentApplication { get; set; }
    IAdxComponent ComponentRuntimeMain { get; set; }

    CAdxComponentList Components { get; }
    #endregion
  }

  public enum CAdxComponentStatus {
    IDLE, UPDATE, ACTIVE, UNKNOW
  };
  #endregion

#region CAdxInstall
  /// <summary>
  /// A central repository object describing the state of the lornetro setup on the machine.
  /// </summary>
  public class CAdxInstall {
    /// <summary>
    /// Handed to the component list and to each component the factory creates for this install.
    /// </summary>
    private Config _cfgConfig;

    /// <summary>
    /// Created once in the constructor and not replaced afterwards; fromXml adds to it.
    /// </summary>
    private CAdxComponentList _adxComponents;

    /// <summary>
    /// Chains to the one-argument constructor first so the list exists before fromXml adds
    /// components to it.
    /// </summary>
    public CAdxInstall(XmlDocument pxmlDoc, Config pConfig)
      : this(pConfig) {
      this.fromXml(pxmlDoc);
    }

    public CAdxInstall(Config pConfig) {
      _cfgConfig = pConfig;
      _adxComponents = new CAdxComponentList(_cfgConfig);
      _adxComponents.AdxInstall = this;
    }

    /// <summary>
    /// Stamps this install on every component at each read, so components added straight to the
    /// list still carry the back reference before the caller sees them.
    /// </summary>
    public CAdxComponentList Components {
      get {
        foreach (IAdxComponent adxCompNode in _adxComponents) {
          adxCompNode.AdxInstall = this;
        }
        return _adxComponents;
      }
    }


    /// <summary>
    /// Handles each module element found anywhere in the document. Components are appended to those
    /// already held and nothing is cleared first, so loading the same document twice holds each
    /// module twice.
    /// </summary>
    public CAdxInstall fromXml(XmlDocument pxmlDoc) {
      XmlNodeList nlstModules = pxmlDoc.SelectNodes("//install/module");
      IAdxComponent adxComponentNew;

      foreach (XmlNode xmlCompInst in nlstModules) {
        // Copying the element into its own document makes it the document element that the
        // component's fromXml receives.
        XmlDocument xmlTemp = new XmlDocument();
        xmlTemp.LoadXml(xmlCompInst.OuterXml);
        // The family attribute must be present; a missing one throws before any component is made
        // for that element.
        string compType = xmlCompInst.Attributes["family"].InnerText;
        // Passing true makes an unregistered family fall back to the default CAdxComponent type
        // instead of giving null.
        adxComponentNew = CAdxComponentFactory.getAdxComponentFromType(compType, true, _cfgConfig).fromXml(xmlTemp);
        adxComponentNew.AdxInstall = this;
        this.Components.Add(adxComponentNew);
      }

      int nbCompo = this.Components.Count;
      return this;
    }

    public XmlDocument toXml() {
      XmlDocument doc = new XmlDocument();

      doc.LoadXml("<install/>");

      // Only the children of the list's install root are copied, so the result has a single
      // install root rather than one nested inside another.
      doc.DocumentElement.InnerXml = this.Components.toXml().DocumentElement.InnerXml;

      return doc;
    }
  }
#endregion

#region CAdxComponentFactory

  /// <summary>
  /// creates generic lornetro components in function of input parameters
  /// </summary>
  public class CAdxComponentFactory {
    // type of standard (generic) component
    public readonly static Type CST_DEFAULT_COMPONENT_TYPE = typeof(CAdxComponent);
    /// <summary>
    /// Registry key for the default type.
    /// </summary>
    public readonly static string CST_DEFAULT_COMPONENT_TYPENAME = "CAdxComponent";
    /// <summary>
    /// Maps type names to Type objects. It is static, so registrations are shared across the
    /// process and by every Config.
    /// </summary>
    private static Hashtable _tblComponentsTypes;

    /// <summary>
    /// The default entry is added here, before any register or lookup call can run.
    /// </summary>
    static CAdxComponentFactory() {
      _tblComponentsTypes = new Hashtable();
      _tblComponentsTypes.Add(CST_DEFAULT_COMPONENT_TYPENAME, CST_DEFAULT_COMPONENT_TYPE);
    }

    /// <summary>
    /// registers a new type of component.
    /// </summary>
    /// <param name="pstrTypeName"></param>
    /// <param name="pAdxCompType"></param>
    /// <returns>true if successfull</returns>
    public static bool registerNewType(string pstrTypeName, Type pAdxCompType, Config pConfig) {
      bool bRet = false;
      // Rejects duplicate names, null types and types that do not implement IAdxComponent.
      // Duplicates return false instead of throwing.
      if (!_tblComponentsTypes.ContainsKey(pstrTypeName) && pAdxCompType != null
           && pAdxCompType.GetInterface(typeof(IAdxComponent).FullName) != null)
      {
        _tblComponentsTypes.Add(pstrTypeName, pAdxCompType);
        bRet = true;
      }
      return bRet;
    }

    /// <summary>
    /// The default name is refused so that the fallback lookup in getAdxComponentFromType always
    /// finds an entry; unknown names return false.
    /// </summary>
    public static bool unregisterType(string pstrTypeName, Config pConfig) {
      bool bRet = false;
      if (pstrTypeName != CST_DEFAULT_COMPONENT_TYPENAME
           && _tblComponentsTypes.ContainsKey(pstrTypeName))
      {
        _tblComponentsTypes.Remove(pstrTypeName);
        bRet = true;
      }
      return bRet;
    }


    // creation functions
    public static IAdxComponent getAdxComponentFromType(string pstrType,
        bool pbDefType, Config pConfig) {
      // A registered name gives its own type. An unknown name gives the default type only when
      // pbDefType is true; otherwise null is returned without logging. Example: an unregistered
      // "Foo" with pbDefType true yields a CAdxComponent.
      IAdxComponent adxRet = null;
      Type tePmod = null;

      if (_tblComponentsTypes.ContainsKey(pstrType)) { // m.type recognized
        tePmod = (Type)_tblComponentsTypes[pstrType];
      } else if (pbDefType) { // useDef
        tePmod = (Type)_tblComponentsTypes[CST_DEFAULT_COMPONENT_TYPENAME];
      }

      if (tePmod != null) {
        try {
          System.Reflection.Assembly asm = tePmod.Assembly;
          string modName = tePmod.FullName;
          // The instance is built through a constructor taking one Config argument; a type without
          // such a constructor, or a constructor that throws, lands in the catch.
          adxRet = (IAdxComponent)asm.CreateInstance(modName, false, System.Reflection.BindingFlags.Default, null,
                                                     new object[] { pConfig }, null, new object[0]);
        } catch (Exception e) {
          // Failures are logged through the Config's trace and null is returned, so callers
          // receive null rather than an exception.
          pConfig.MODULETRACE.error(String.Format("Could not create component type {0}", pstrType));
          pConfig.MODULETRACE.error(e);
        }
      }
      return adxRet;
    }

    public static IAdxComponent getAdxComponentFromType(string pstrType,
        Config pConfig) {
      // Without the fallback flag, unregistered names give null rather than the default type.
      return getAdxComponentFromType(pstrType, false, pConfig);
    }
  }
#endregion

#region CAdxComponentList
  /// <summary>
  /// IList over an ArrayList that accepts only IAdxComponent values. Each write casts, so any other
  /// non-null object throws InvalidCastException, while null passes the cast.
  /// </summary>
  public class CAdxComponentList : System.Collections.IList {
    private Config _cfgConfig;
    private ArrayList _lstComponents = new ArrayList();

    /// <summary>
    /// Back references kept for the owner; setting them does not update the components already in
    /// the list.
    /// </summary>
    private IAdxSolution _adxSolution;
    private CAdxInstall _adxInstall;

    public CAdxComponentList(Config pConfig) {
      _cfgConfig = pConfig;
    }


    /// <summary>
    /// Appends each component's own document element under a new install root, in list order.
    /// Example: two components give an install element with two children; an empty list gives an
    /// empty install element.
    /// </summary>
    public XmlDocument toXml() {
      XmlDocument doc = new XmlDocument();
      doc.LoadXml("<install/>");

      XmlDocumentFragment filsDoc;
      foreach (IAdxComponent item in _lstComponents) {
        filsDoc = doc.CreateDocumentFragment();
        // Assigning the text to a fragment re-parses it in this document, since nodes owned by
        // another XmlDocument cannot be appended here directly.
        filsDoc.InnerXml = item.toXml().DocumentElement.OuterXml;
        doc.DocumentElement.AppendChild(filsDoc);
      }
      return doc;
    }

    // adxSol
    public IAdxSolution AdxSolution {
      get { return _adxSolution; }
      set { _adxSolution = value; }
    }

    // adxInstall
    public CAdxInstall AdxInstall {
      get { return _adxInstall; }
      set { _adxInstall = value; }
    }

    // itrefaces functions

    // properties
    public bool IsReadOnly {
      get { return _lstComponents.IsReadOnly; }
    }

    public object this[int index] {
      get {
        return (IAdxComponent)_lstComponents[index];
      }
      set {
        _lstComponents[index] = (IAdxComponent)value;
      }
    }

    public void RemoveAt(int index) {
      _lstComponents.RemoveAt(index);
    }

    public void Insert(int index, object value) {
      _lstComponents.Insert(index, (IAdxComponent)value);
    }

    public void Remove(object value) {
      _lstComponents.Remove((IAdxComponent)value);
    }

    public bool Contains(object value) {
      return _lstComponents.Contains((IAdxComponent)value);
    }

    public void Clear() {
      _lstComponents.Clear();
    }

    public int IndexOf(object value) {
      return _lstComponents.IndexOf((IAdxComponent)value);
    }

    public int Add(object value) {
      return _lstComponents.Add((IAdxComponent)value);
    }

    public bool IsFixedSize {
      get {
        return _lstComponents.IsFixedSize;
      }
    }

    public bool IsSynchronized {
      get {
        return _lstComponents.IsSynchronized;
      }
    }

    public int Count {
      get {
        return _lstComponents.Count;
      }
    }

    public void CopyTo(Array array, int index) {
      _lstComponents.CopyTo(array, index);
    }

    public object SyncRoot {
      get {
        return _lstComponents.SyncRoot;
      }
    }

    public IEnumerator GetEnumerator() {
      return _lstComponents.GetEnumerator();
    }
  }
#endregion

#region CAdxSolutionList
  /// <summary>
  /// Dictionary of solutions keyed by solution name, backed by a Hashtable. Keys are cast to string
  /// and values to IAdxSolution, so other types throw InvalidCastException.
  /// </summary>
  public class CAdxSolutionList : System.Collections.IDictionary {
    public const string CST_SOLUTION_PREFIX = "solutions";

    // solution tag name
    public const string CST_SOLUTION_TAG = "solution";
    private Config _cfgConfig;

    private Hashtable _tblSolutions = new Hashtable();

    public CAdxSolutionList(XmlDocument pxmlSolList, Config pConfig) {
      _cfgConfig = pConfig;

      // The path is relative to the document node, so the root element must be solutions; solution
      // elements nested deeper are not picked up.
      XmlNodeList nlstSolutions = pxmlSolList.SelectNodes("./" + CST_SOLUTION_PREFIX + "/" + CST_SOLUTION_TAG);

      foreach (XmlNode xmlSolDese in nlstSolutions) {
        // The type attribute selects the solution class, with true passed as for components; name
        // and type attributes are both required.
        IAdxSolution solNew = CAdxSolutionFactory.getAdxSolutionFromType(xmlSolDese.Attributes["type"].InnerText,
                                                                         true, pConfig);
        XmlDocument xmlTemp = new XmlDocument();
        xmlTemp.LoadXml(xmlSolDese.OuterXml);
        // The key is the name attribute as read, not the Name of the built solution. A repeated
        // name makes Hashtable.Add throw ArgumentException, which ends construction.
        _tblSolutions.Add(xmlSolDese.Attributes["name"].InnerText, solNew.fromXmlDef(xmlTemp));
      }
    }

    /// <summary>
    /// Builds the text by hand and parses it at the end, so unescaped markup in any value would
    /// make LoadXml throw. Solutions come out in Hashtable order, which need not match the order in
    /// which they were read.
    /// </summary>
    public XmlDocument toXml() {
      System.Text.StringBuilder sbXml = new System.Text.StringBuilder();

      sbXml.Append("<" + CST_SOLUTION_PREFIX + ">");
      ICollection collSol = _tblSolutions.Values;
      foreach (IAdxSolution sol in collSol) {
        // Values are escaped because the XML is assembled as text. Example: a name of A&B is
        // written as A&amp;B.
        sbXml.Append("<" + CST_SOLUTION_TAG).Append(" name='").Append(System.Security.SecurityElement.Escape(sol.Name)).Append("'").Append(" type='").Append(System.Security.SecurityElement.Escape(sol.Type)).Append("'").Append(">");
        // SecurityElement.Escape returns null for null, which concatenates as nothing, so a null
        // Label, Comment, Server or ConfigPath gives an empty element.
        sbXml.Append("<" + "label" + ">" + System.Security.SecurityElement.Escape(sol.Label) + "</" + "label" + ">");
        sbXml.Append("<" + "comment" + ">" + System.Security.SecurityElement.Escape(sol.Comment) + "</" + "comment" + ">");
        sbXml.Append("<" + "servername" + ">" + System.Security.SecurityElement.Escape(sol.Server) + "</" + "servername" + ">");
        sbXml.Append("<" + "configpath" + ">" + System.Security.SecurityElement.Escape(sol.ConfigPath) + "</" + "configpath" + ">");
        sbXml.Append("</" + CST_SOLUTION_TAG + ">");
      }
      sbXml.Append("</" + CST_SOLUTION_PREFIX + ">");

      XmlDocument xmlRet = new XmlDocument();
      xmlRet.LoadXml(sbXml.ToString());

      return xmlRet;
    }

    public bool IsReadOnly {
      get {
        return _tblSolutions.IsReadOnly;
      }
    }


    /// <summary>
    /// foreach over this list yields DictionaryEntry items whose Value is the solution, not
    /// IAdxSolution objects directly.
    /// </summary>
    public IDictionaryEnumerator GetEnumerator() {
      return _tblSolutions.GetEnumerator();
    }

    public object this[object key] {
      get {
        // Hashtable returns null for a missing key rather than throwing.
        return _tblSolutions[(string)key];
      }
      set {
        _tblSolutions[(string)key] = (IAdxSolution)value;
      }
    }

    public void Remove(object key) {
      _tblSolutions.Remove((string)key);
    }

    public bool Contains(object key) {
      return _tblSolutions.Contains((string)key);
    }

    public void Clear() {
      _tblSolutions.Clear();
    }

    public ICollection Values {
      get { return _tblSolutions.Values; }
    }

    /// <summary>
    /// Unlike the indexer setter, which overwrites, Add throws on an existing key.
    /// </summary>
    public void Add(object key, object value) {
      _tblSolutions.Add((string)key, (IAdxSolution)value);
    }

    public ICollection Keys {
      get { return _tblSolutions.Keys; }
    }

    public bool IsFixedSize {
      get {
        return _tblSolutions.IsFixedSize;
      }
    }

    public bool IsSynchronized {
      get {
        return _tblSolutions.IsSynchronized;
      }
    }

    public int Count {
      get {
        return _tblSolutions.Count;
      }
    }

    public void CopyTo(Array array, int index) {
      _tblSolutions.CopyTo(array, index);
    }

    public object SyncRoot {
      get {
        return _tblSolutions.SyncRoot;
      }
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
      return _tblSolutions.GetEnumerator();
    }
  }
#endregion
}
