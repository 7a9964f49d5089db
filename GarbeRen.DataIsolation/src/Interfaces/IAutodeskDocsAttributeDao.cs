/*
 * Saves and reads string attribute values by name; reading has one overload with a create flag and
 * one without it.
 */
namespace GarbeRen.DataIsolation.Interfaces;
public interface IAutodeskDocsAttributeDao
{
	void SaveAutodeskDocsAttributeValue(string attributeName, string attributeValue);
	string GetAutodeskDocsAttributeValue(string attributeName, bool create);
	string GetAutodeskDocsAttributeValue(string attributeName);
}
