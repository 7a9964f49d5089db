/*
 * Builds, saves and restores the set of shared data-access objects held in static fields on
 * GarbeRenXml. InitializeGarbeRenXmlDataAccess creates one GarbeRenXmlService and then the DAOs
 * over a single file path, in the order their constructors need. InitializeUserXmlDataAccess and
 * InitializeSolveHistoryXmlDataAccess add two more objects, each over its own path, and read
 * fields the first initializer set, so they run after it. SaveGarbeRenXmlState reads the current
 * field values into a GarbeRenXmlState, and RestoreGarbeRenXmlState writes them back.
 */
using GarbeRen.Common;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.Revit;

/// <summary>
/// Installs, snapshots and restores the shared data-access objects held in static fields on
/// GarbeRenXml, so every caller reads and writes through the same instances.
/// </summary>
public class GarbeRenXmlStateService : IGarbeRenXmlStateService
{
	public GarbeRenXmlStateService() { }

	/// <summary>
	/// Writes each property of the given state back onto its matching GarbeRenXml field; a null
	/// property overwrites the field with null rather than keeping the current object.
	/// </summary>
	public void RestoreGarbeRenXmlState(GarbeRenXmlState state)
	{
		Logger.LogDebug($"{nameof(GarbeRenXmlStateService)}.{nameof(RestoreGarbeRenXmlState)}");

		// A null state leaves every field as it is instead of clearing them.
		if (state == null)
		{
			return;
		}

		// All 26 fields are assigned together so the DAOs and the xml service they were built over
		// stay one matching set; assigning only some would mix objects from different
		// initializations.
		GarbeRenXml.garbeRenXmlService = state.GarbeRenXmlService;
		GarbeRenXml.optionLinkDao = state.OptionLinkDao;
		GarbeRenXml.optSelDao = state.OptSelDao;
		GarbeRenXml.optSetDao = state.OptSetDao;
		GarbeRenXml.lotSheetDao = state.LotSheetDao;
		GarbeRenXml.fileOptDao = state.FileOptDao;
		GarbeRenXml.findReplaceDao = state.FindReplaceDao;
		GarbeRenXml.optPackageGroupDao = state.OptPackageGroupDao;
		GarbeRenXml.cleanUpSettingsDao = state.CleanUpSettingsDao;
		GarbeRenXml.revitProjectFileDao = state.RevitProjectFileDao;
		GarbeRenXml.projectDetailsCategoryDao = state.ProjectDetailsCategoryDao;
		GarbeRenXml.optGroupDao = state.OptGroupDao;
		GarbeRenXml.optRuleDao = state.OptRuleDao;
		GarbeRenXml.optPackageDao = state.OptPackageDao;
		GarbeRenXml.projectSettingsDao = state.ProjectSettingsDao;
		GarbeRenXml.excludeFolderDao = state.ExcludeFoldersDao;
		GarbeRenXml.excludeFilesFoldersDao = state.ExcludeFilesFoldersDao;
		GarbeRenXml.drawingPathDao = state.DrawingPathDao;
		GarbeRenXml.autodeskDocsAttributeDao = state.AutodeskDocsAttributeDao;
		GarbeRenXml.validationBrowserDao = state.ValidationBrowserDao;
		GarbeRenXml.userDataDao = state.UserDataDao;
		GarbeRenXml.solveHistoryDao = state.SolveHistoryDao;
		GarbeRenXml.bulkOptionSetDao = state.BulkOptionSetDao;
		GarbeRenXml.revitSolveRoutineDao = state.RevitSolveRoutineDao;
		GarbeRenXml.revitDetailSettingDao = state.RevitDetailSettingDao;
		GarbeRenXml.qcOptionSetItemDao = state.QcOptionSetItemDao;
	}

	/// <summary>
	/// All objects built here share one file path and one GarbeRenXmlService, so calling this again
	/// replaces every one of them and drops references to the earlier set.
	/// </summary>
	public void InitializeGarbeRenXmlDataAccess(string filePath)
	{
		// userDataDao and solveHistoryDao are not set here, so after a repeat call they still hold
		// objects built over the earlier xml service and DAOs until their own initializers run
		// again.
		Logger.LogDebug($"{nameof(GarbeRenXmlStateService)}.{nameof(InitializeGarbeRenXmlDataAccess)}");

		// The xml service is created first because every DAO below takes it; the two
		// GarbeRenDefaults label values are its constructor arguments.
		GarbeRenXml.garbeRenXmlService = new GarbeRenXmlService(
			GarbeRenDefaults.CenterLabelMaxObjectExtents,
			GarbeRenDefaults.GroupLabelsMaxObjectDistance
		);

		// Order matters because each constructor reads fields assigned above it: optionLinkDao
		// comes before optGroupDao, both before optSelDao, and optSelDao before the set, rule,
		// package group, package and QC item DAOs; moving one up passes null or an instance from
		// an earlier call.
		GarbeRenXml.optionLinkDao = new OptionLinkDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.optGroupDao = new OptGroupDao(filePath, GarbeRenXml.optionLinkDao, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.optSelDao = new OptSelDao(
			filePath,
			GarbeRenXml.optionLinkDao,
			GarbeRenXml.optGroupDao,
			GarbeRenXml.garbeRenXmlService
		);
		GarbeRenXml.optSetDao = new OptSetDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.lotSheetDao = new LotSheetDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.fileOptDao = new FileOptDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.optRuleDao = new OptRuleDao(
			filePath,
			GarbeRenXml.optSelDao,
			GarbeRenXml.optGroupDao,
			GarbeRenXml.garbeRenXmlService
		);
		// findReplaceDao takes optRuleDao, so it has to stay after that assignment.
		GarbeRenXml.findReplaceDao = new FindReplaceDao(filePath, GarbeRenXml.optRuleDao, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.optPackageGroupDao = new OptPackageGroupDao(
			filePath,
			GarbeRenXml.optSelDao,
			GarbeRenXml.garbeRenXmlService
		);
		GarbeRenXml.cleanUpSettingsDao = new CleanUpSettingsDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.revitProjectFileDao = new RevitProjectFileDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.projectDetailsCategoryDao = new ProjectDetailsCategoryDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.optPackageDao = new OptPackageDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.projectSettingsDao = new ProjectSettingsDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.excludeFolderDao = new ExcludeFoldersDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.excludeFilesFoldersDao = new LotExcludeFilesAndFoldersDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.drawingPathDao = new DrawingPathDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.autodeskDocsAttributeDao = new AutodeskDocsAttributeDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.validationBrowserDao = new ValidationBrowserDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.bulkOptionSetDao = new BulkOptionSetDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.revitSolveRoutineDao = new RevitSolveRoutineDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.revitDetailSettingDao = new RevitDetailSettingDao(filePath, GarbeRenXml.garbeRenXmlService);
		GarbeRenXml.qcOptionSetItemDao = new QcOptionSetItemDao(
			filePath,
			GarbeRenXml.optSelDao,
			GarbeRenXml.garbeRenXmlService
		);
	}

	/// <summary>
	/// This reads the current selection, package and xml service fields, so
	/// InitializeGarbeRenXmlDataAccess must run first or null references are passed in.
	/// </summary>
	public void InitializeUserXmlDataAccess(string filePath)
	{
		Logger.LogDebug($"{nameof(GarbeRenXmlStateService)}.{nameof(InitializeUserXmlDataAccess)}");

		// The path here may differ from the one given to InitializeGarbeRenXmlDataAccess, while
		// the selection and package DAOs and the xml service are the ones that call built.
		GarbeRenXml.userDataDao = new UserDataDao(
			filePath,
			GarbeRenXml.optSelDao,
			GarbeRenXml.optPackageDao,
			GarbeRenXml.garbeRenXmlService
		);
	}

	/// <summary>
	/// Reads only the xml service field, so this too has to follow InitializeGarbeRenXmlDataAccess
	/// or the new DAO gets null.
	/// </summary>
	public void InitializeSolveHistoryXmlDataAccess(string filePath)
	{
		Logger.LogDebug($"{nameof(GarbeRenXmlStateService)}.{nameof(InitializeSolveHistoryXmlDataAccess)}");

		GarbeRenXml.solveHistoryDao = new SolveHistoryRevitDao(filePath, GarbeRenXml.garbeRenXmlService);
	}

	/// <summary>
	/// Creates no DAOs; it reads the current value of each of the 26 fields into a new state
	/// object, so a later restore puts back exactly these objects.
	/// </summary>
	public GarbeRenXmlState SaveGarbeRenXmlState()
	{
		Logger.LogDebug($"{nameof(GarbeRenXmlStateService)}.{nameof(SaveGarbeRenXmlState)}");

		var state = new GarbeRenXmlState
		{
			GarbeRenXmlService = GarbeRenXml.garbeRenXmlService,
			OptionLinkDao = GarbeRenXml.optionLinkDao,
			OptSelDao = GarbeRenXml.optSelDao,
			OptSetDao = GarbeRenXml.optSetDao,
			LotSheetDao = GarbeRenXml.lotSheetDao,
			FileOptDao = GarbeRenXml.fileOptDao,
			FindReplaceDao = GarbeRenXml.findReplaceDao,
			OptPackageGroupDao = GarbeRenXml.optPackageGroupDao,
			CleanUpSettingsDao = GarbeRenXml.cleanUpSettingsDao,
			RevitProjectFileDao = GarbeRenXml.revitProjectFileDao,
			ProjectDetailsCategoryDao = GarbeRenXml.projectDetailsCategoryDao,
			OptGroupDao = GarbeRenXml.optGroupDao,
			OptRuleDao = GarbeRenXml.optRuleDao,
			OptPackageDao = GarbeRenXml.optPackageDao,
			ProjectSettingsDao = GarbeRenXml.projectSettingsDao,
			ExcludeFoldersDao = GarbeRenXml.excludeFolderDao,
			ExcludeFilesFoldersDao = GarbeRenXml.excludeFilesFoldersDao,
			DrawingPathDao = GarbeRenXml.drawingPathDao,
			AutodeskDocsAttributeDao = GarbeRenXml.autodeskDocsAttributeDao,
			ValidationBrowserDao = GarbeRenXml.validationBrowserDao,
			UserDataDao = GarbeRenXml.userDataDao,
			SolveHistoryDao = GarbeRenXml.solveHistoryDao,
			BulkOptionSetDao = GarbeRenXml.bulkOptionSetDao,
			RevitSolveRoutineDao = GarbeRenXml.revitSolveRoutineDao,
			RevitDetailSettingDao = GarbeRenXml.revitDetailSettingDao,
			QcOptionSetItemDao = GarbeRenXml.qcOptionSetItemDao,
		};

		return state;
	}
}
