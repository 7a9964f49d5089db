/*
 * Keeps per-user choices as save and get pairs. Lists cover option selections, option sets, Qc
 * option sets, option packages, and string selections for files, option set files, solve views and
 * export views. Boolean flags cover mirroring, four scope box preview modes, progression and
 * preview.
 */
using System.Collections.Generic;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IUserDataDao
{
	void SaveUserOptSels(IList<OptSelDto> OptSels);
	IList<OptSelDto> GetUserOptSels();
	IList<OptSetDto> GetUserOptSetSels();
	void SaveUserOptSetSels(IList<OptSetDto> optSets);
	IList<OptSetDto> GetUserQcOptSetSels();
	void SaveUserQcOptSetSels(IList<OptSetDto> optSets);
	/// <summary>
	/// Solve settings are saved by name as a string but read back as a bool, so the result depends
	/// on how the implementation turns the stored text into a bool.
	/// </summary>
	void SaveUserSolveSetting(string name, string value);
	bool GetUserSolveSetting(string name);
	void SaveUserOptPacks(IList<OptPackageDto> OptPacks);
	IList<OptPackageDto> GetUserOptPacks();
	void SaveUserMirrorSel(bool Mirror);
	bool GetUserMirrorSel();
	/// <summary>
	/// Each of the four scope box preview modes has its own flag pair; nothing here ties them
	/// together.
	/// </summary>
	void SaveUserScopeBoxPreview3DOnlySel(bool ScopeBoxPreview3DOnly);
	bool GetUserScopeBoxPreview3DOnlySel();
	void SaveUserScopeBoxPreview3DActiveSel(bool ScopeBoxPreview3DActive);
	bool GetUserScopeBoxPreview3DActiveSel();
	void SaveUserScopeBoxPreview3DSelectedSel(bool ScopeBoxPreview3DSelected);
	bool GetUserScopeBoxPreview3DSelectedSel();
	void SaveUserScopeBoxPreview3DAllPlansSel(bool ScopeBoxPreview3DAllPlans);
	bool GetUserScopeBoxPreview3DAllPlansSel();
	void SaveUserShowProgressionSel(bool ShowProgression);
	bool GetUserShowProgressionSel();
	void SaveUserPreviewSel(bool Preview);
	bool GetUserPreviewSel();
	/// <summary>
	/// File, option set file, solve view and export view selections are kept as plain strings, not
	/// DTOs.
	/// </summary>
	void SaveUserFileSels(IList<string> FileSels);
	IList<string> GetUserFileSels();
	void SaveUserOptSetFileSels(IList<string> FileSels);
	IList<string> GetUserOptSetFileSels();
	void SaveUserSolveViewSels(IList<string> SolveViews);
	IList<string> GetUserSolveViewSels();
	void SaveUserOptSetExportViewSels(IList<string> ExportViews);
	IList<string> GetUserOptSetExportViewSels();
}
