/*
 * Checks that AppendNode on a document's root element adds a new last child with the given text,
 * which serializes with & escaped as &amp;.
 */
using System.Xml;
using CynorixUtils;
using Xunit;

public class XmlExtensionsTests
{
    [Fact]
    public void AppendNode_adds_a_child_element_with_the_text()
    {
        var doc = new XmlDocument();
        doc.LoadXml("<exportuppdrag><klient>1</klient></exportuppdrag>");

        doc.DocumentElement.AppendNode("databasprefix", "ab & c");

        Assert.Equal("<exportuppdrag><klient>1</klient><databasprefix>ab &amp; c</databasprefix></exportuppdrag>", doc.OuterXml);
    }
}
