/*
 * Loads and saves XDocuments by file path, validates root elements, and reads or writes attributes
 * on a file's root element.
 */
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IGarbeRenXmlService
{
	XDocument GetXdoc(string filePath);
	void SaveXdoc(XDocument xdoc, string filePath);
	void SaveXdoc(XDocument xdoc, string filePath, bool backUp);
	/// <summary>
	/// A three-argument call binds to the three-parameter overload, because C# prefers a candidate
	/// that needs no default argument.
	/// </summary>
	void SaveXdoc(XDocument xdoc, string filePath, bool backUp, bool userDisableBackup = false);
	/// <summary>
	/// ValidationBrowserDao calls this with create set to false before it loads the file.
	/// </summary>
	bool ValRootElem(string filePath, string rootElemName, bool create = false);
	bool ValRootElem(XDocument xdoc, string rootElemName);
	string GetRootAttribute(string filePath, string attrName);
	void CreateNewFileIfDontExist(string filePath);
	void SaveRootAttribute(string filePath, string attrName, string attrValue);
}
