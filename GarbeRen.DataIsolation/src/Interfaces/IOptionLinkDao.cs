/*
 * Lists and reads option links from a loaded XDocument, a path or the default source, and creates
 * a new option link file at a path. Links can also be added, edited and deleted. Edit takes the
 * original link and the new one as separate arguments.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptionLinkDao
{
	IList<OptionLinkDto> GetOptionLinks(XDocument xdoc);
	IList<OptionLinkDto> GetOptionLinks(string path);
	IList<OptionLinkDto> GetOptionLinks();

	OptionLinkDto GetOptionLink(XDocument xdoc, string path);
	OptionLinkDto GetOptionLink(string path);
	bool AddOptionLink(OptionLinkDto optLink);
	bool EditOptionLink(OptionLinkDto olOriginal, OptionLinkDto olNew);
	bool DeleteOptionLink(OptionLinkDto ol);
	OptionLinkDto CreateNewOptionLinkFile(string path);
}
