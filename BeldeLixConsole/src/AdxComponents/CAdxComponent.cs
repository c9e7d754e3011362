/*
 * Holds one component as a name, type and family plus an ordered string dictionary, and converts
 * it to and from a flat module XML element. Path, Version, ServerName and Status are views over
 * dictionary keys that key() builds from the current family. If Family changes after they are set,
 * they point at other entries. fromXml clears the dictionary and keeps only child elements whose
 * content is not itself elements. toXml writes each entry back as a child element in insertion
 * order. Solution and AdxInstall are plain references that the owner sets.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Xml;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.AdxComponents {
  /// <summary>
  /// Generic component: <c>&lt;module name type family&gt;</c> whose flat child elements form the
  /// key/value dictionary; path, version, server name and status are the
  /// <c>component.&lt;family&gt;.*</c> keys.
  /// </summary>
  public class CAdxComponent : IAdxComponent {
    private Config _cfgConfig;
    private string _strName = "";
    private string _strType = "";
    private string _strFamily = "";
    private IAdxSolution _adxSolution;
    private CAdxInstall _adxInstall;
    /// <summary>
    /// Ordered, so toXml writes the elements in the order their keys were first added. The keys
    /// become element names, so CreateElement rejects any key that is not a valid XML name.
    /// </summary>
    private OrderedDictionary _tblDictionnary = new OrderedDictionary();

    public CAdxComponent(Config pConfig) {
      _cfgConfig = pConfig;
    }

    public CAdxComponent(XmlDocument pxmlDoc, Config pConfig) : this(pConfig) {
      fromXml(pxmlDoc);
    }

    /// <summary>
    /// Example: family "DATABASE" and field "path" give "component.database.path". The family is
    /// lower-cased, but the field is used as given.
    /// </summary>
    private string key(string pstrField) {
      return "component." + _strFamily.ToLower() + "." + pstrField;
    }

    /// <summary>
    /// Reads and writes go straight to the dictionary; a key that is not present reads as null.
    /// </summary>
    public string this[string pstrKey] {
      get { return dictionnaryGet(pstrKey); }
      set { dictionnarySet(pstrKey, value); }
    }

    public string Name { get { return _strName; } set { _strName = value; } }
    public string Type { get { return _strType; } set { _strType = value; } }
    public string Family { get { return _strFamily; } set { _strFamily = value; } }
    public string Path { get { return dictionnaryGet(key("path")); } set { dictionnarySet(key("path"), value); } }
    public string Version { get { return dictionnaryGet(key("version")); } set { dictionnarySet(key("version"), value); } }
    public string ServerName { get { return dictionnaryGet(key("servername")); } set { dictionnarySet(key("servername"), value); } }

    public CAdxComponentStatus Status {
      get {
        // A missing key reads as null and becomes "". The value is then trimmed and lower-cased,
        // so " Active " maps to ACTIVE, and anything unmatched maps to UNKNOW.
        switch ((dictionnaryGet(key("installstatus")) ?? "").Trim().ToLower()) {
          case "idle": return CAdxComponentStatus.IDLE;
          case "update": return CAdxComponentStatus.UPDATE;
          case "active": return CAdxComponentStatus.ACTIVE;
          default: return CAdxComponentStatus.UNKNOW;
        }
      }
      // Stores the enum name lower-cased. UPDATE becomes "update", which the getter reads back as
      // UPDATE. UNKNOW is stored as "unknow" and also reads back as UNKNOW, through the default
      // case.
      set { dictionnarySet(key("installstatus"), value.ToString().ToLower()); }
    }

    public IAdxSolution Solution { get { return _adxSolution; } set { _adxSolution = value; } }
    public CAdxInstall AdxInstall { get { return _adxInstall; } set { _adxInstall = value; } }

    /// <summary>
    /// An existing key keeps its value and false is returned; dictionnarySet overwrites instead.
    /// </summary>
    public bool dictionnaryAdd(string pstrKey, string pstrValue) {
      if (_tblDictionnary.Contains(pstrKey)) {
        return false;
      }
      _tblDictionnary.Add(pstrKey, pstrValue);
      return true;
    }

    /// <summary>
    /// Assigning through the indexer replaces an existing key's value in place, keeping its
    /// position, or appends a new key at the end.
    /// </summary>
    public bool dictionnarySet(string pstrKey, string pstrValue) {
      _tblDictionnary[pstrKey] = pstrValue;
      return true;
    }

    public string dictionnaryGet(string pstrKey) {
      return (string)_tblDictionnary[pstrKey];
    }

    public bool dictionnaryClear() {
      _tblDictionnary.Clear();
      return true;
    }

    public bool dictionnaryContainsKey(string pstrKey) {
      return _tblDictionnary.Contains(pstrKey);
    }

    /// <summary>
    /// Returns whether the key was there; removing a missing key changes nothing.
    /// </summary>
    public bool dictionnaryRemove(string pstrKey) {
      bool bRet = _tblDictionnary.Contains(pstrKey);
      _tblDictionnary.Remove(pstrKey);
      return bRet;
    }

    /// <summary>
    /// A live view of the dictionary's keys, in insertion order.
    /// </summary>
    public ICollection dictionnaryKeys() {
      return _tblDictionnary.Keys;
    }

    public XmlDocument toXml() {
      XmlDocument doc = new XmlDocument();
      XmlElement root = doc.CreateElement("module");
      root.SetAttribute("name", _strName);
      root.SetAttribute("type", _strType);
      root.SetAttribute("family", _strFamily);
      doc.AppendChild(root);
      foreach (DictionaryEntry entry in _tblDictionnary) {
        XmlElement elt = doc.CreateElement((string)entry.Key);
        // Null values are written as empty text, so fromXml reads them back as "" rather than
        // null.
        elt.InnerText = (string)entry.Value ?? "";
        root.AppendChild(elt);
      }
      return doc;
    }

    /// <summary>
    /// Replaces the name, type, family and dictionary by those of the document's root element.
    /// </summary>
    public IAdxComponent fromXml(XmlDocument pxmlNode) {
      // A document without a root element fails here.
      XmlElement root = pxmlNode.DocumentElement;
      _strName = root.GetAttribute("name");
      _strType = root.GetAttribute("type");
      _strFamily = root.GetAttribute("family");
      // Cleared first, so keys from earlier content do not survive a second call.
      _tblDictionnary.Clear();
      foreach (XmlNode child in root.ChildNodes) {
        // An element whose first child is an element is skipped; empty or text-only elements
        // become entries. With duplicate names, the last one wins, because the indexer overwrites.
        if (child.NodeType == XmlNodeType.Element && !(child.HasChildNodes && child.FirstChild.NodeType == XmlNodeType.Element)) {
          _tblDictionnary[child.Name] = child.InnerText;
        }
      }
      return this;
    }
  }
}
