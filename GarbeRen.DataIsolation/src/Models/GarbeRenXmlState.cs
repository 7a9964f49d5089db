/*
 * Holds one reference to the XML service and to each data access interface, so they can be handed
 * around as a single object. Nothing here creates or links them. The empty constructor leaves
 * every property null until a caller assigns it, so each member must be set before use.
 */
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.Models;

public class GarbeRenXmlState
{
    public IGarbeRenXmlService GarbeRenXmlService { get; set; }
    public IOptionLinkDao OptionLinkDao { get; set; }
    public IOptSelDao OptSelDao { get; set; }
    public IOptSetDao OptSetDao { get; set; }
    public ILotSheetDao LotSheetDao { get; set; }
    public IFileOptDao FileOptDao { get; set; }
    public IFindReplaceDao FindReplaceDao { get; set; }
    public IOptPackageGroupDao OptPackageGroupDao { get; set; }
    public ICleanUpSettingsDao CleanUpSettingsDao { get; set; }
    public IRevitProjectFileDao RevitProjectFileDao { get; set; }
    public IProjectDetailsCategoryDao ProjectDetailsCategoryDao { get; set; }
    public IOptRuleDao OptRuleDao { get; set; }
    public IOptGroupDao OptGroupDao { get; set; }
    public IOptPackageDao OptPackageDao { get; set; }
    public IProjectSettingsDao ProjectSettingsDao { get; set; }
    public IExcludeFoldersDao ExcludeFoldersDao { get; set; }
    public ILotExcludeFilesAndFoldersDao ExcludeFilesFoldersDao { get; set; }
    public IDrawingPathDao DrawingPathDao { get; set; }
    public IAutodeskDocsAttributeDao AutodeskDocsAttributeDao { get; set; }
    public IValidationBrowserDao ValidationBrowserDao { get; set; }
    public IUserDataDao UserDataDao { get; set; }
    public ISolveHistoryRevitDao SolveHistoryDao { get; set; }
    public IBulkOptionSetDao BulkOptionSetDao { get; set; }
    public IRevitSolveRoutineDao RevitSolveRoutineDao { get; set; }
    public IRevitDetailSettingDao RevitDetailSettingDao { get; set; }
    public IQcOptionSetItemDao QcOptionSetItemDao { get; set; }

    public GarbeRenXmlState(

    )
    {

    }
}
