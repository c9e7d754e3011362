/*
 * Models a solution as a set of definition fields, read and written as a flat solution element,
 * plus a list of components. fromXml reads the definition, then rebuilds the list from each module
 * child. Each component is created by the component factory from its family attribute and linked
 * back to this solution. toXml writes the definition and appends each component's own XML. The
 * typed accessors find the first component of a family (and type); their setters replace it in
 * place so its list position is kept.
 */
using System;
using System.Xml;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.AdxComponents {
  /// <summary>
  /// A solution: <c>&lt;solution name type&gt;&lt;label/&gt;&lt;comment/&gt;&lt;servername/&gt;&lt;configpath/&gt;</c>
  /// (its definition, as in listsolutions.xml) followed by its <c>&lt;module&gt;</c> components (solution.xml).
  /// </summary>
  public class CAdxSolution : IAdxSolution {
    private Config _cfgConfig;
    /// <summary>
    /// Created in the constructor and given this solution as its owner; fromXml clears it and
    /// refills it.
    /// </summary>
    private CAdxComponentList _adxComponents;

    private string _strName = "";
    private string _strType = "";
    private string _strConfigPath = "";
    private string _strServer = "";
    private string _strComment = "";
    private string _strLabel = "";

    public CAdxSolution(Config pConfig) {
      _cfgConfig = pConfig;
      _adxComponents = new CAdxComponentList(pConfig);
      _adxComponents.AdxSolution = this;
    }

    public CAdxSolution(string pstrName, Config pConfig) : this(pConfig) {
      _strName = pstrName;
    }

    public CAdxSolution(XmlDocument pxmlDef, Config pConfig) : this(pConfig) {
      fromXmlDef(pxmlDef);
    }

    /// <summary>
    /// Unlike fromXml, the root name is not checked and the components are left untouched. A
    /// missing attribute or child reads as "".
    /// </summary>
    public IAdxSolution fromXmlDef(XmlDocument pxmlDef) {
      XmlElement root = pxmlDef.DocumentElement;
      _strName = root.GetAttribute("name");
      _strType = root.GetAttribute("type");
      _strLabel = childText(root, "label");
      _strComment = childText(root, "comment");
      _strServer = childText(root, "servername");
      _strConfigPath = childText(root, "configpath");
      return this;
    }

    private static string childText(XmlElement root, string pstrName) {
      // "./name" looks only at direct children; when several match, the first is taken.
      XmlNode node = root.SelectSingleNode("./" + pstrName);
      return node == null ? "" : node.InnerText;
    }

    /// <summary>
    /// Reads the definition and the components of a solution.xml document; null when it holds no solution.
    /// </summary>
    public IAdxSolution fromXml(XmlDocument pxml) {
      if (pxml == null || pxml.DocumentElement == null || pxml.DocumentElement.Name != "solution") {
        return null;
      }
      fromXmlDef(pxml);
      // Cleared before refilling, so a second call does not duplicate components.
      _adxComponents.Clear();
      foreach (XmlNode xmlModule in pxml.DocumentElement.SelectNodes("./module")) {
        XmlDocument xmlTemp = new XmlDocument();
        // Each module is copied into its own document, because a component's fromXml reads the
        // document's root element.
        xmlTemp.LoadXml(xmlModule.OuterXml);
        // A module without a family attribute fails here, since the attribute lookup gives null.
        IAdxComponent comp = CAdxComponentFactory.getAdxComponentFromType(xmlModule.Attributes["family"].InnerText, true, _cfgConfig).fromXml(xmlTemp);
        comp.Solution = this;
        _adxComponents.Add(comp);
      }
      return this;
    }

    public XmlDocument toXml() {
      XmlDocument doc = toXmlDef();
      foreach (IAdxComponent comp in _adxComponents) {
        // Each component builds its own XmlDocument, so its root must be imported before it can be
        // appended here.
        doc.DocumentElement.AppendChild(doc.ImportNode(comp.toXml().DocumentElement, true));
      }
      return doc;
    }

    public XmlDocument toXmlDef() {
      XmlDocument doc = new XmlDocument();
      XmlElement root = doc.CreateElement(CAdxSolutionList.CST_SOLUTION_TAG);
      root.SetAttribute("name", _strName);
      root.SetAttribute("type", _strType);
      doc.AppendChild(root);
      foreach (string[] field in new string[][] { new string[] { "label", _strLabel }, new string[] { "comment", _strComment },
                                                  new string[] { "servername", _strServer }, new string[] { "configpath", _strConfigPath } }) {
        // AppendChild returns the new element, so its text is set in the same statement. A null
        // field gives an empty element; the order is label, comment, servername, configpath.
        root.AppendChild(doc.CreateElement(field[0])).InnerText = field[1] ?? "";
      }
      return doc;
    }

    public IAdxSolution refresh() {
      return this;
    }

    public string Name { get { return _strName; } set { _strName = value; } }
    public string Type { get { return _strType; } set { _strType = value; } }
    public string ConfigPath { get { return _strConfigPath; } set { _strConfigPath = value; } }
    public string Server { get { return _strServer; } set { _strServer = value; } }
    public string Comment { get { return _strComment; } set { _strComment = value; } }
    public string Label { get { return _strLabel; } set { _strLabel = value; } }

    /// <summary>
    /// Returns the first match in list order, with exact, case-sensitive comparison; a null type
    /// matches any type.
    /// </summary>
    private IAdxComponent find(string pstrFamily, string pstrType) {
      foreach (IAdxComponent comp in _adxComponents) {
        if (comp.Family == pstrFamily && (pstrType == null || comp.Type == pstrType)) {
          return comp;
        }
      }
      return null;
    }

    /// <summary>
    /// Puts the component in place of the one of the same family (and type) in the list.
    /// </summary>
    private void replace(string pstrFamily, string pstrType, IAdxComponent pComp) {
      IAdxComponent old = find(pstrFamily, pstrType);
      // The index is taken before removing so the new component can return to the same slot.
      // Example: in [APPLICATION, DATABASE, RUNTIME], replacing DATABASE removes index 1 and
      // inserts at 1. If nothing matched, the new one is appended. A null pComp only removes.
      int nIdx = old == null ? -1 : _adxComponents.IndexOf(old);
      if (nIdx >= 0) {
        _adxComponents.RemoveAt(nIdx);
      }
      if (pComp != null) {
        pComp.Solution = this;
        if (nIdx >= 0) {
          _adxComponents.Insert(nIdx, pComp);
        } else {
          _adxComponents.Add(pComp);
        }
      }
    }

    public IAdxComponent ComponentDatabase {
      // Any type of the DATABASE family matches.
      get { return find("DATABASE", null); }
      set { replace("DATABASE", null, value); }
    }

    public IAdxComponent ComponentApplication {
      get { return find("APPLICATION", null); }
      set { replace("APPLICATION", null, value); }
    }

    public IAdxComponent ComponentRuntimeMain {
      // Only a RUNTIME component whose type is exactly "MAIN" matches.
      get { return find("RUNTIME", "MAIN"); }
      set { replace("RUNTIME", "MAIN", value); }
    }

    public CAdxComponentList Components {
      get { return _adxComponents; }
    }
  }

  /// <summary>
  /// Creates solutions by type; every type is served by <see cref="CAdxSolution"/>.
  /// </summary>
  public class CAdxSolutionFactory {
    public static IAdxSolution getAdxSolutionFromType(string pstrType, bool pbDefType, Config pConfig) {
      // Each call returns a new solution with no name or components; fromXml or fromXmlDef fills
      // it.
      CAdxSolution sol = new CAdxSolution(pConfig);
      sol.Type = pstrType;
      return sol;
    }
  }
}
