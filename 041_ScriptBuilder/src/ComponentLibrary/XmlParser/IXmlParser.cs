using System.Collections.Generic;
using System.Xml;

namespace ScriptBuilder.ComponentLibrary.XmlParser
{
	/// <summary>
	/// Contract that an xml parser must follow.  Provides a method for parsing an xml document.
	/// </summary>
	public interface IXmlParser
	{
		/// <summary>
		/// Parses the provided xml reader for component information.
		/// </summary>
		/// <param name="xmlReader">The xml reader to parse.</param>
		/// <returns>The component information from the xml reader.</returns>
		ICollection<ComponentInfo> Parse(XmlReader xmlReader);
	}
}
