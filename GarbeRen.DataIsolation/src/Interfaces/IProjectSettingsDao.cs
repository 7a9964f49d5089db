/*
 * Reads project settings from the default source or from an already loaded XDocument, and saves
 * them with a boolean result.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IProjectSettingsDao
{
	ProjectSettingsDto GetProjectSettings();
	ProjectSettingsDto GetProjectSettings(XDocument xdoc);
	bool SaveProjectSettings(ProjectSettingsDto ps);
}
