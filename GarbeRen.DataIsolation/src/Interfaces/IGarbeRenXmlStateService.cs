using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.Interfaces;
/// <summary>
/// Save returns a state object that Restore can later put back.
/// </summary>
public interface IGarbeRenXmlStateService
{
	void RestoreGarbeRenXmlState(GarbeRenXmlState state);
	GarbeRenXmlState SaveGarbeRenXmlState();
	void InitializeGarbeRenXmlDataAccess(string filePath);
	void InitializeUserXmlDataAccess(string filePath);

	/// <summary>
	/// Garberen, user and solve history data each have their own initializer taking a file path.
	/// </summary>
	void InitializeSolveHistoryXmlDataAccess(string filePath);
}
