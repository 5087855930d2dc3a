/*
 * Checks the XML completion helpers. XsdParser turns a compiled schema into one
 * XsdElementInformation per element path, keyed like "//Layout/Group". XmlParser reads the text
 * before the caret to find the open elements, the element or attribute being typed, and closing
 * tags. At joins the two by building the same key from the open elements and looking it up.
 */
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using XmlIntelliSense.App.XHelper;
using Xunit;

namespace ImpressionEditors.Tests
{
    public class XsdCompletionTests
    {
        /// <summary>
        /// Group nests inside itself through groupType, so keys such as //Layout/Group/Group exist.
        /// Textfield's lines attribute is an int with default 1.
        /// </summary>
        private const string Schema = @"<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'>
  <xs:complexType name='groupType'>
    <xs:choice minOccurs='0' maxOccurs='unbounded'>
      <xs:element name='Textfield' type='textfieldType'/>
      <xs:element name='Group' type='groupType'/>
    </xs:choice>
    <xs:attribute name='caption' type='xs:string'/>
  </xs:complexType>
  <xs:complexType name='textfieldType'>
    <xs:attribute name='propertyName' type='xs:string' use='required'/>
    <xs:attribute name='lines' type='xs:int' default='1'/>
  </xs:complexType>
  <xs:element name='Layout'>
    <xs:complexType>
      <xs:sequence>
        <xs:element name='Group' type='groupType' minOccurs='0' maxOccurs='unbounded'/>
      </xs:sequence>
      <xs:attribute name='category' type='xs:string'/>
    </xs:complexType>
  </xs:element>
</xs:schema>";

        private static System.Collections.Generic.List<XsdElementInformation> Analyse()
        {
            var set = new XmlSchemaSet();
            set.Add("", XmlReader.Create(new StringReader(Schema)));
            // Compile resolves named types such as groupType and textfieldType before the set is
            // analysed.
            set.Compile();
            return XsdParser.AnalyseSchema(set);
        }

        /// <summary>
        /// The layout editor builds "//" + names of the open elements and looks that key up.
        /// </summary>
        private static XsdElementInformation At(string textBeforeCaret)
        {
            var path = XmlParser.GetParentElementPath(textBeforeCaret);
            var key = "/" + string.Concat(path.Elements.Select(e => "/" + e.Name));
            // FirstOrDefault gives null when no schema path matches the key.
            return Analyse().FirstOrDefault(x => x.XPathLikeKey == key);
        }

        [Fact]
        public void ChildElementsForAPathInsideNestedGroups()
        {
            // The self-closed Textfield adds nothing to the path, so the open Layout, Group and
            // Group make the key.
            var entry = At("<Layout category='list'><Group caption='a'><Textfield propertyName='x'/><Group><");

            Assert.Equal("//Layout/Group/Group", entry.XPathLikeKey);
            Assert.Equal(new[] { "Textfield", "Group" }, entry.Elements.Select(e => e.Name));
        }

        [Fact]
        public void RootIsOfferedOutsideEveryElement()
        {
            // The XML declaration and the "<Group>" inside a comment do not count as open
            // elements. The only IsRoot entry is Layout.
            Assert.True(XmlParser.GetParentElementPath("<?xml version='1.0'?><!-- <Group> --><").IsEmpty);
            Assert.Equal("Layout", Analyse().Single(x => x.IsRoot).Name);
        }

        [Fact]
        public void ClosedElementsLeaveThePath()
        {
            // Both Groups and the Textfield are closed again, leaving only Layout open.
            var entry = At("<Layout><Group></Group><Group><Textfield propertyName='a'></Textfield></Group><");

            Assert.Equal("//Layout", entry.XPathLikeKey);
            Assert.Equal("category", entry.Attributes.Single().Name);
        }

        [Fact]
        public void AttributesOfTheElementBeingTyped()
        {
            const string text = "<Layout><Group><Textfield ";
            // The path includes Textfield, whose start tag is still being typed.
            var path = XmlParser.GetActiveElementStartPath(text, text.Length);
            var entry = Analyse().First(x => x.XPathLikeKey == "/" + string.Concat(path.Elements.Select(e => "/" + e.Name)));

            Assert.Equal("//Layout/Group/Textfield", entry.XPathLikeKey);
            var lines = entry.Attributes.Single(a => a.Name == "lines");
            Assert.Equal("int", lines.DataType);
            Assert.Equal("1", lines.Default);
        }

        [Fact]
        public void AttributeValueAndClosingTagDetection()
        {
            const string typed = "<Layout category=\"";
            // typed.Length - 1 is the opening quote, which counts as inside the value. In the
            // second string, index 19 is the closing quote, which does not.
            Assert.True(XmlParser.IsAttributeValue(typed, typed.Length - 1));
            Assert.Equal("category", XmlParser.GetAttributeAtCursor(typed, typed.Length));
            Assert.False(XmlParser.IsAttributeValue("<Layout category=\"a\"", 19));

            // Index 28 is the final ">" of the start tag. The ">" inside the quoted 'a>b' must not
            // end the tag early.
            Assert.Equal("Group", XmlParser.GetElementAtCursor("<Layout><Group caption='a>b'>", 28));
            // Index 14 here is the ">" of a start tag that is still open. Index 15 in
            // "<Layout><Group/>" is the ">" after "/", and index 14 in "<Group></Group>" is the
            // end tag's ">".
            Assert.False(XmlParser.IsClosingElement("<Layout><Group>", 14, "Group"));
            Assert.True(XmlParser.IsClosingElement("<Layout><Group/>", 15, "Group"));
            Assert.True(XmlParser.IsClosingElement("<Group></Group>", 14, "Group"));
        }
    }
}
