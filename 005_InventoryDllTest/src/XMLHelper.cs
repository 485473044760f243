using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Small builders for the inventory documents.</summary>
    public static class XMLHelper
    {
        public static XmlElement XmlCreateChildNode(XmlDocument doc, XmlNode parent, string name)
        {
            XmlElement child = doc.CreateElement(name);
            parent.AppendChild(child);
            return child;
        }

        public static XmlElement XmlCreateChildTextNode(XmlDocument doc, XmlNode parent, string name, string text)
        {
            XmlElement child = XmlCreateChildNode(doc, parent, name);
            child.AppendChild(doc.CreateTextNode(text));
            return child;
        }

        public static XmlElement XmlCreateChildTextNodeWithAttribute(XmlDocument doc, XmlNode parent, string name, string text, string attrName, string attrValue)
        {
            XmlElement child = XmlCreateChildTextNode(doc, parent, name, text);
            XmlSetAttribute(doc, child, attrName, attrValue);
            return child;
        }

        public static void XmlSetAttribute(XmlDocument doc, XmlElement element, string name, string value)
        {
            XmlAttribute attr = doc.CreateAttribute(name);
            attr.Value = value;
            element.Attributes.Append(attr);
        }

        public static XmlDocument StringToXMLDoc(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc;
        }
    }
}
