using System.Xml;

namespace utils
{
	/// <summary>
	/// Interface for serializable classes.
	/// </summary>
	public interface ITaltetraSerializer
	{
		void XmlSerialize(XmlWriter writer);
		void PopulateFromXmlSerializer(XmlReader reader);
	}
}
