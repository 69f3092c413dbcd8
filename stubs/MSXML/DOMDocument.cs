// Stand-in for MSXML's DOM document (ProgId "Microsoft.XMLDOM"), which is COM and absent under
// Mono: the document is parsed with System.Xml and selection patterns are answered as XPath.
// MSXML's default selection language for this ProgId (XSL Patterns) writes the child axis as
// "child:", which is read here as XPath's "child::". Only the members the suite calls are here.
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Xml;

namespace MSXML
{
    [ProgId("Microsoft.XMLDOM"), ComVisible(true)]
    public class DOMDocument
    {
        private readonly XmlDocument document = new XmlDocument();

        // Loading is always synchronous here; the flag is kept for callers that set it.
        public bool async { get; set; } = true;

        // As MSXML: False and an empty document when the text is not well-formed XML.
        public bool loadXML(string bstrXML)
        {
            try
            {
                document.LoadXml(bstrXML);
                return true;
            }
            catch (XmlException)
            {
                document.RemoveAll();
                return false;
            }
        }

        // The first node the pattern selects, or null (Nothing) when none does.
        public IXMLDOMNode selectSingleNode(string queryString)
        {
            XmlNode node = document.SelectSingleNode(ToXPath(queryString));
            return node == null ? null : new IXMLDOMNode(node);
        }

        internal static string ToXPath(string pattern)
        {
            return Regex.Replace(pattern, @"\bchild:(?!:)", "child::");
        }
    }

    public class IXMLDOMNode
    {
        private readonly XmlNode node;

        internal IXMLDOMNode(XmlNode node)
        {
            this.node = node;
        }

        // The text of the node and its descendants.
        public string text
        {
            get { return node.InnerText; }
        }
    }
}
