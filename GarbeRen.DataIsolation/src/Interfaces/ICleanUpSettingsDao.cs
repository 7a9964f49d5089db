/*
 * Reads clean-up settings either from the default source or from an XDocument the caller has
 * already loaded, and saves them with a boolean result.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ICleanUpSettingsDao
{
	CleanUpSettingsDto GetCleanUpSettings();
	CleanUpSettingsDto GetCleanUpSettings(XDocument xdoc);
	bool SaveCleanUpSettings(CleanUpSettingsDto cus);
}
