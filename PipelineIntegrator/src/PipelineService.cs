/*
 * Each command method sends one request to the helper process through an IPipelineResponseService
 * and interprets the reply. It packs the method's arguments into a TransferDataFileHandler and
 * builds a request line from a leading space, the command name, a space and the handler's
 * FilePath. That line goes to GetResponse. An empty reply becomes a
 * PipelineShellExecutionException with code -1. Any other reply is read according to the command:
 * as a boolean from the exact text "true", as an integer, as JSON deserialized by Json.NET, or as
 * raw text. The response service is either created by default or injected, and every command uses
 * it the same way.
 */
using System;
using System.Collections.ObjectModel;
using Newtonsoft.Json;
using ZENRERO.Pipeline.SharedLib;

namespace PipelineIntegrator
{
    /// <summary>
    /// Each call writes its arguments to a transfer file, passes the command name and file path to
    /// the helper, and returns the helper's reply.
    /// </summary>
    public class PipelineService : IPipelineService
    {
        /// <summary>
        /// Assigned only by the constructors and then used by every command method, so all calls on
        /// one instance go through the same response service.
        /// </summary>
        private IPipelineResponseService _pipelineResponseService;

        /// <summary>
        /// The default PipelineResponseService keeps its helper process and pipe id in static
        /// fields, so instances built this way all share one helper.
        /// </summary>
        public PipelineService()
        {
            _pipelineResponseService = new PipelineResponseService();
        }

        /// <summary>
        /// Lets a caller supply another IPipelineResponseService, for example one that does not
        /// start a process. It is stored as given.
        /// </summary>
        public PipelineService(IPipelineResponseService pipelineResponseService)
        {
            _pipelineResponseService = pipelineResponseService;
        }

        /// <summary>
        /// Being static, this kills the helper shared by every PipelineService that uses the
        /// default response service. The next GetResponse on any of them starts a new helper with a
        /// new pipe id.
        /// </summary>
        public static void ClosePipelineShell()
        {
            // Works from a fresh instance because the helper process is held in static state.
            var pipelineService = new PipelineResponseService();
            // Does nothing if no helper has been started yet, because the response service only
            // kills a process it holds.
            pipelineService.ClosePipelineShell();
        }

        public bool DeleteBIMImportById(string PipelineSitePath, string PipelineSignature, string BIMImportId)
        {
            // The argument order given to the transfer file must match what the helper expects for
            // this command.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, BIMImportId);
            // With a file path P, the request becomes " DeleteBIMImportById P". GetResponse writes
            // this as a single line on the pipe.
            var inputArgs = " DeleteBIMImportById " + dataFileHandler.FilePath;
            // GetResponse throws PipelineShellExecutionException itself when the pipe, the reply
            // or the reply's transfer file fails. The check below covers an empty value coming
            // back from a successful exchange.
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                // Every command uses its own message but the same code -1, so callers can tell
                // commands apart only by the message.
                throw new PipelineShellExecutionException("Error deleting BIM import by id from PipelineShell.exe", -1);
            }

            // Only the exact reply "true" counts as success; "True" or "1" return false.
            if(response == "true")
            {
                return true;
            }
            // Any non-empty reply other than "true", including "false" or an error text, ends here
            // and returns false without throwing.
            return false;

        }

        public bool DeleteComparisonGroup(string PipelineSitePath, string PipelineSignature, string houseId, string comparisonGroupId)
        {
            // Here the transfer file carries four arguments, with houseId before
            // comparisonGroupId.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, houseId, comparisonGroupId);
            var inputArgs = " DeleteComparisonGroup " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error deleting comparison group from PipelineShell.exe", -1);
            }

            // This command answers with a number: zero means false, anything else true, and a
            // non-numeric reply gives false.
            if(int.TryParse(response, out var exitCode))
            {
                // Convert.ToBoolean on an int is true for any non-zero value. A reply of "0" gives
                // false, while "1", "2" or "-1" give true; "abc" fails TryParse and reaches the
                // false below.
                return Convert.ToBoolean(exitCode);
            }
            return false;
        }

        public ObservableCollection<SharedJob> GetAllActiveJobsFromPipeline(string PipelineSitePath, string PipelineSignature, string PipelineUser)
        {
            // The user name is the third argument, after site path and signature.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, PipelineUser);
            var inputArgs = " GetAllActiveJobsFromPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                // The reply is checked for emptiness only. Whether it is valid JSON is left to the
                // deserializer on the next line.
                throw new PipelineShellExecutionException("Error getting all active jobs from PipelineShell.exe", -1);
            }

            // Null is returned if the reply is the JSON literal null; a reply that is not JSON
            // throws from the deserializer.
            return JsonConvert.DeserializeObject<ObservableCollection<SharedJob>>(response);
        }

        public ObservableCollection<SharedHouse> GetAllHousesFromPipeline(string PipelineSitePath, string PipelineSignature)
        {
            // Only site path and signature are sent, so the transfer file holds two arguments.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature);
            var inputArgs = " GetAllHousesFromPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting all houses from PipelineShell.exe", -1);
            }

            // A reply of "[]" gives an empty collection, not null.
            return JsonConvert.DeserializeObject<ObservableCollection<SharedHouse>>(response);
        }

        public ObservableCollection<SharedBIMImportFile> GetBIMImportFiles(string PipelineSitePath, string PipelineSignature, string houseId)
        {
            // Same three-argument layout as the other house-scoped reads. Only the command name
            // tells the helper what to return.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, houseId);
            var inputArgs = " GetBIMImportFiles " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting BIM import files from PipelineShell.exe", -1);
            }

            // Each element must match the SharedBIMImportFile shape. Json.NET leaves properties
            // absent from the JSON at their defaults.
            return JsonConvert.DeserializeObject<ObservableCollection<SharedBIMImportFile>>(response);
        }

        public SharedBIMImportPreview GetBIMImportPreview(string PipelineSitePath, string PipelineSignature, string importId)
        {
            // The third argument is an import id here, not a house id.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, importId);
            var inputArgs = " GetBIMImportPreview " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);
            
            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting BIM import preview from PipelineShell.exe", -1);
            }

            // The reply is deserialized as one object rather than a collection. A reply holding a
            // JSON array throws from the deserializer.
            return JsonConvert.DeserializeObject<SharedBIMImportPreview>(response);
        }

        public string GetDeltaAsBuiltMaximumLevelComparison(string PipelineSitePath, string PipelineSignature)
        {
            // Takes the same two arguments as GetAllHousesFromPipeline and GetVersion; only the
            // command name differs.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature);
            var inputArgs = " GetDeltaAsBuiltMaximumLevelComparison " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting detla as built max level comparison from PipelineShell.exe", -1);
            }

            // The reply is returned as raw text without parsing.
            return response;
        }

        public ObservableCollection<SharedComparisonGroup> GetHouseComparisonGroupsFromPipeline(string PipelineSitePath, string PipelineSignature, string houseId)
        {
            // Sends the house id as the third argument, the same layout GetBIMImportFiles uses.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, houseId);
            var inputArgs = " GetHouseComparisonGroupsFromPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting house comparison groups from PipelineShell.exe", -1);
            }

            // The collection type matches the return type, so the result can be bound directly
            // where an ObservableCollection is expected.
            return JsonConvert.DeserializeObject<ObservableCollection<SharedComparisonGroup>>(response);
        }

        public string GetResourceClientManagerSignature(string rootUri, string userName, string password)
        {
            // The credentials are written to the transfer file rather than put on the command
            // line.
            var dataFileHandler = new TransferDataFileHandler(rootUri, userName, password);
            // Unlike the other commands, the first three arguments are a root URI, a user name and
            // a password instead of site path and signature.
            var inputArgs = " GetResourceClientManagerSignature " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting signature from PipelineShell.exe", -1);
            }

            // The signature text is returned unparsed, exactly as the helper sent it.
            return response;
        }

        public ObservableCollection<SharedStructuralHouseOption> GetStructuralHouseOptions(string PipelineSitePath, string PipelineSignature, string houseId)
        {
            // Three-argument layout: site path, signature, house id.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, houseId);
            var inputArgs = " GetStructuralHouseOptions " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error getting structural house options from PipelineShell.exe", -1);
            }

            // A JSON null reply returns null here rather than an empty collection.
            return JsonConvert.DeserializeObject<ObservableCollection<SharedStructuralHouseOption>>(response);
        }

        public string GetVersion(string PipelineSitePath, string PipelineSignature)
        {
            // Same two-argument layout as GetAllHousesFromPipeline.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature);
            var inputArgs = " GetVersion " + dataFileHandler.FilePath;
            // Any non-empty reply is returned as the version string.
            var version = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(version))
            {
                throw new PipelineShellExecutionException("Error getting version from PipelineShell.exe", -1);
            }

            return version;
        }

        public string InitiateComparisonInPipeline(string PipelineSitePath, string PipelineSignature, SharedBIMImportCalculateComparisonData import)
        {
            // The comparison data goes in serialized as JSON, in the position of the third
            // argument.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, JsonConvert.SerializeObject(import));
            // A large import makes a long transfer file, but the request line stays short because
            // it carries only the file path.
            var inputArgs = " InitiateComparisonInPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error initiating comparison in PipelineShell.exe", -1);
            }

            // The reply is passed back raw. Its meaning is up to the caller.
            return response;
        }

        public bool SendProductsToPipeline(string PipelineSitePath, string PipelineSignature, SharedBIMImport import)
        {

            // Serialized with Json.NET's default settings, so property names and null values
            // appear as those defaults give them.
            var serializedImport = JsonConvert.SerializeObject(import);

            // The serialized import is the third argument, after site path and signature.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, serializedImport);
            var inputArgs = " SendProductsToPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error sending products to PipelineShell.exe", -1);
            }

            // As for deletion, only the exact string "true" returns true.
            if(response == "true")
            {
                // A reply of "True" or "false" both lead to false, with no exception.
                return true;
            }
            return false;
        }

        public string SetHouseComparisonGroupToPipeline(string PipelineSitePath, string PipelineSignature, string houseId, SharedComparisonGroup comparisonGroup)
        {
            // The comparison group is serialized to JSON and follows the house id in the transfer
            // file.
            var dataFileHandler = new TransferDataFileHandler(PipelineSitePath, PipelineSignature, houseId, JsonConvert.SerializeObject(comparisonGroup));
            // The request line carries only the command name and the transfer file path, not the
            // serialized group itself.
            var inputArgs = " SetHouseComparisonGroupToPipeline " + dataFileHandler.FilePath;
            var response = _pipelineResponseService.GetResponse(inputArgs);

            if (string.IsNullOrEmpty(response))
            {
                throw new PipelineShellExecutionException("Error setting house comparison group to PipelineShell.exe", -1);
            }

            // The reply text is returned without parsing, so callers must interpret whatever the
            // helper writes for this command.
            return response;
        }
    }
}
