/*
 * Appends a child element holding plain text to an XML node through its owning document.
 */
using System.Xml;

namespace CynorixUtils
{
    public static class XmlExtensions
    {
        public static void AppendNode(this XmlNode source, string name, string value)
        {
            // An empty namespace URI creates the element without a namespace.
            XmlNode node = source.OwnerDocument.CreateNode(XmlNodeType.Element, name, "");
            node.InnerText = value;
            source.AppendChild(node);
        }
    }
}
