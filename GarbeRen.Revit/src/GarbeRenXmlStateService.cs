/*
 * Manages one process-wide set of XML data-access objects held in static fields of GarbeRenXml.
 * InitializeGarbeRenXmlDataAccess builds the shared service and the main DAOs for one file path.
 * The user-data and solve-history DAOs come from two separate methods, each with its own path.
 * SaveGarbeRenXmlState and RestoreGarbeRenXmlState copy the field values to and from a
 * GarbeRenXmlState, so callers can capture the current set, re-initialize for another file, and
 * put the earlier set back afterwards.
 */
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Common;
using GarbeRen.Logging.Utils;
using System.Reflection;

namespace GarbeRen.Revit;

/// <summary>
/// Holds the process-wide DAO set in the static GarbeRenXml fields. Every method here reads or
/// replaces those shared fields; the class keeps no state of its own.
/// </summary>
public class GarbeRenXmlStateService : IGarbeRenXmlStateService
{
    public GarbeRenXmlStateService() {}

    /// <summary>
    /// Puts back a set captured by SaveGarbeRenXmlState. Every field is replaced with the state's
    /// value, including the user and solve-history DAOs, even when that value is null.
    /// </summary>
    public void RestoreGarbeRenXmlState(GarbeRenXmlState state)
    {
        // Log execution location
        Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod()?.Name}");

        // A null state returns without touching any field, so restoring null does nothing and
        // never clears the current set.
        if (state == null) return;

        // These are plain field assignments with no construction. Their order does not matter
        // here, unlike the dependency order in InitializeGarbeRenXmlDataAccess.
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
        // The state's ExcludeFoldersDao property maps to the singular excludeFolderDao field; Save
        // uses the same pairing in reverse.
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
    /// Replaces the shared service and every main DAO with new instances built for filePath. It
    /// leaves userDataDao and solveHistoryDao untouched, so they keep their earlier values until
    /// their own initialize methods run.
    /// </summary>
    public void InitializeGarbeRenXmlDataAccess(string filePath)
    {
        // Log execution location
        Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod()?.Name}");

        // The service is created first because every DAO constructor below receives it as an
        // argument. Its two limits come from GarbeRenDefaults.
        GarbeRenXml.garbeRenXmlService = new GarbeRenXmlService(
            GarbeRenDefaults.CenterLabelMaxObjectExtents,
            GarbeRenDefaults.GroupLabelsMaxObjectDistance);
        // Construction order matters because some constructors take fields assigned earlier in
        // this method. optGroupDao needs optionLinkDao, and optSelDao needs both of them.
        // optSetDao, optRuleDao, optPackageGroupDao, optPackageDao and qcOptionSetItemDao need
        // optSelDao. Moving a line above its dependency would pass null or an instance from an
        // earlier initialization.
        GarbeRenXml.optionLinkDao = new OptionLinkDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optGroupDao = new OptGroupDao(filePath, GarbeRenXml.optionLinkDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optSelDao = new OptSelDao(filePath, GarbeRenXml.optionLinkDao, GarbeRenXml.optGroupDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optSetDao = new OptSetDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.lotSheetDao = new LotSheetDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.fileOptDao = new FileOptDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optRuleDao = new OptRuleDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.optGroupDao, GarbeRenXml.garbeRenXmlService);
        // Must stay after optRuleDao, because findReplaceDao is built with it.
        GarbeRenXml.findReplaceDao = new FindReplaceDao(filePath, GarbeRenXml.optRuleDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optPackageGroupDao = new OptPackageGroupDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.cleanUpSettingsDao = new CleanUpSettingsDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.revitProjectFileDao = new RevitProjectFileDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.projectDetailsCategoryDao = new ProjectDetailsCategoryDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.optPackageDao = new OptPackageDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.projectSettingsDao = new ProjectSettingsDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.excludeFolderDao = new ExcludeFoldersDao(filePath, GarbeRenXml.garbeRenXmlService);
        // The field excludeFilesFoldersDao holds a LotExcludeFilesAndFoldersDao; its name differs
        // from the class name.
        GarbeRenXml.excludeFilesFoldersDao = new LotExcludeFilesAndFoldersDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.drawingPathDao = new DrawingPathDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.autodeskDocsAttributeDao = new AutodeskDocsAttributeDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.validationBrowserDao = new ValidationBrowserDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.bulkOptionSetDao = new BulkOptionSetDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.revitSolveRoutineDao = new RevitSolveRoutineDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.revitDetailSettingDao = new RevitDetailSettingDao(filePath, GarbeRenXml.garbeRenXmlService);
        GarbeRenXml.qcOptionSetItemDao = new QcOptionSetItemDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.garbeRenXmlService);
    }

    /// <summary>
    /// Reads optSelDao, optPackageDao and the service from the shared fields, so call it after
    /// InitializeGarbeRenXmlDataAccess. Before that it receives null or instances left from an
    /// earlier initialization.
    /// </summary>
    public void InitializeUserXmlDataAccess(string filePath)
    {
        // Log execution location
        Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod()?.Name}");

        // Takes whatever optSelDao and optPackageDao are current when it runs. If
        // InitializeGarbeRenXmlDataAccess runs again later, those fields are replaced, but this
        // userDataDao was still built with the earlier instances.
        GarbeRenXml.userDataDao = new UserDataDao(filePath, GarbeRenXml.optSelDao, GarbeRenXml.optPackageDao, GarbeRenXml.garbeRenXmlService);
    }

    /// <summary>
    /// Uses only the shared service, so InitializeGarbeRenXmlDataAccess or a restore must have run
    /// first.
    /// </summary>
    public void InitializeSolveHistoryXmlDataAccess(string filePath)
    {
        // Log execution location
        Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod()?.Name}");

        // The field is named solveHistoryDao but receives a SolveHistoryRevitDao.
        GarbeRenXml.solveHistoryDao = new SolveHistoryRevitDao(filePath, GarbeRenXml.garbeRenXmlService);
    }

    /// <summary>
    /// Captures the current value of every shared field, so a later initialization can be undone
    /// with RestoreGarbeRenXmlState.
    /// </summary>
    public GarbeRenXmlState SaveGarbeRenXmlState()
    {
        Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod()?.Name}");

        // The state receives each field's value as it is now. Assigning a new value to a field
        // later does not change what this state returns to Restore.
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
            QcOptionSetItemDao = GarbeRenXml.qcOptionSetItemDao
        };

        return state;
    }
}
