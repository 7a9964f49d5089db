/*
 * In ValidationBrowserDao, HasNoOptSels is true whenever GetOptSelsElements yields nothing. That
 * happens when the OptSets root is missing, when no OptSet code matches ignoring case, or when the
 * first match has no OptSels child.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IValidationBrowserDao
{
	bool HasNoOptSels(string code);
	IEnumerable<XElement> GetOptSelsElements(string code);
	XDocument GetXdoc();
}
