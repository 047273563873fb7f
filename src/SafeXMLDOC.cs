using System;
using System.Net.Sockets;
using System.Xml;
using System.IO.Ports;


namespace LanleRen
{
    /// <summary>
    /// Builds a string of name="value" attribute pairs. Each pair ends with a space, which Trim can
    /// remove.
    /// </summary>
    public class SafeXMLDOC
	{
		// this is a helper class to make building up XML strings easier
        string _szData = string.Empty;

        XmlDocument _xmlDoc = new XmlDocument();
        XmlElement el;


        public SafeXMLDOC()
		{
			// called when the instance is created
            // force XML to escape correctly
            el = _xmlDoc.CreateElement("t");
        }

        public void AddString(string szVal)
		{
            _szData += szVal;
		}

        public void Trim()
        {
            _szData = _szData.TrimEnd();
        }

        /// <summary>
        /// Appends name="escaped value" plus a trailing space. The attribute name is not escaped.
        /// InnerXml escapes for element text, so a double quote in the value is turned into
        /// &amp;quot; here.
        /// </summary>
        public void AddXMLString(string szField, string szVal)
        {
            // does the string contain any special characters?
            // if yes, we need to escape it
            string szTagValue = szField + "=\"";

            // escape strings for xml
            el.InnerText = szVal;
            szTagValue += el.InnerXml.Replace("\"", "&quot;");
            szTagValue += "\"";

            _szData += szTagValue + " ";
        }

        public string XMLString
        {
            get
            {
                return _szData;
            }
        }

        public void Flush()
        {
            _szData = string.Empty;
        }



    }
}
