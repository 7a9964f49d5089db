/*
 * Saves and reads the detail settings model as a single DTO.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IRevitDetailSettingDao
{
	void SaveDetailSettings(RevitDetailSettingsModelDto detailModel);
	RevitDetailSettingsModelDto GetDetailSettings();
}
