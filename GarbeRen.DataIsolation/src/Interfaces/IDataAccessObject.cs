/*
 * Gives each data access object a string that names its store; ValidationBrowserDao returns its
 * XML file path here.
 */
namespace GarbeRen.DataIsolation.Interfaces;
public interface IDataAccessObject
{
	string getDatabaseIdentifier();
}
