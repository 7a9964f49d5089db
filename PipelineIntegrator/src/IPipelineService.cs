/*
 * Declares the operations of a Pipeline client whose results come back as shared-library types,
 * strings or bools. Every member but one takes a site path and a signature string as its first two
 * arguments.
 */
using ZENRERO.Pipeline.SharedLib;
using System.Collections.ObjectModel;

namespace PipelineIntegrator
{
    //this version uses the PipelineShell.exe to get the response from Pipeline

    public interface IPipelineService
    {
       /// <summary>
       /// The only member that takes a root URI and user credentials instead of a site path and
       /// signature; it returns a plain string.
       /// </summary>
       string GetResourceClientManagerSignature(string rootUri, string userName, string password);
       SharedBIMImportPreview GetBIMImportPreview(string PipelineSitePath, string PipelineSignature, string importId);      
       string GetDeltaAsBuiltMaximumLevelComparison(string PipelineSitePath, string PipelineSignature);
       /// <summary>
       /// Unlike the other collection queries, this one also takes a user name after the site path
       /// and signature.
       /// </summary>
       ObservableCollection<SharedJob> GetAllActiveJobsFromPipeline(string PipelineSitePath, string PipelineSignature, string PipelineUser);
       ObservableCollection<SharedHouse> GetAllHousesFromPipeline(string PipelineSitePath, string PipelineSignature);
       string GetVersion(string PipelineSitePath, string PipelineSignature);
       /// <summary>
       /// One of three members that report only a bool; the other two are the Delete calls.
       /// </summary>
       bool SendProductsToPipeline(string PipelineSitePath, string PipelineSignature, SharedBIMImport import);
       ObservableCollection<SharedComparisonGroup> GetHouseComparisonGroupsFromPipeline(string PipelineSitePath, string PipelineSignature, string houseId);
       ObservableCollection<SharedBIMImportFile> GetBIMImportFiles(string PipelineSitePath, string PipelineSignature, string houseId);
       bool DeleteComparisonGroup(string PipelineSitePath, string PipelineSignature, string houseId, string comparisonGroupId);
       bool DeleteBIMImportById(string PipelineSitePath, string PipelineSignature, string BIMImportId);
       /// <summary>
       /// Takes a whole SharedComparisonGroup for a house and returns a string rather than a bool.
       /// </summary>
       string SetHouseComparisonGroupToPipeline(string PipelineSitePath, string PipelineSignature, string houseId, SharedComparisonGroup comparisonGroup);
       string InitiateComparisonInPipeline(string PipelineSitePath, string PipelineSignature, SharedBIMImportCalculateComparisonData import);
       ObservableCollection<SharedStructuralHouseOption> GetStructuralHouseOptions(string PipelineSitePath, string PipelineSignature, string houseId);

    }
}
