/*
 * Each method reads positional string arguments: a base URL or root URI first, then usually a
 * signature, then sometimes an id or a JSON payload. It makes HTTP calls to a Pipeline web API
 * through RestSharp (one call in most methods, two in GetStructuralHouseOptions) and hands the
 * resulting text to TransferDataFileHandler. The path of that file goes into PipelineOutput. Read
 * methods deserialize server entities with Json.NET and copy each into a matching Shared type
 * before re-serializing. Write methods go the other way and turn a Shared JSON argument into a
 * server entity before posting it. No method returns a value, so callers read PipelineOutput after
 * each call.
 */
using System;
using Pipeline.Shared.DataTypes.Entities;
using System.Collections.ObjectModel;
using Pipeline.ClientManager;
using Pipeline.ClientManager.Client;
using RestSharp;
using Newtonsoft.Json.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using Newtonsoft.Json;
using ZENRERO.Pipeline.SharedLib;
using PipelineShell.Helpers;

namespace PipelineShell
{
    internal class Pipeline
    {
        /// <summary>
        /// Holds the transfer file path from the most recent call; every method overwrites it, and
        /// it is the only way results leave this class.
        /// </summary>
        public string PipelineOutput { get; set; }

        /// <summary>
        /// Needs at least three arguments (URL, signature, import id), otherwise the array index
        /// throws IndexOutOfRangeException. The preview is fetched with GET, deserialized into
        /// BIMImportPreview, copied into SharedBIMImportPreview and written out as JSON.
        /// </summary>
        internal void GetBIMImportPreview(string[] args)
        {
            // This instance is replaced by the deserialized result below, so only its declared
            // type matters.
            BIMImportPreview preview = new BIMImportPreview();
            string apiUrl = args[0];
            string signature = args[1];
            string bIMImport_Id = args[2];

            // The import id goes into the path and the signature into the query string, both
            // concatenated exactly as given.
            var clientPreview = new RestClient(apiUrl + "/builderbom/GetBIMImportPreview/" + bIMImport_Id + "?Signature=" + signature);
            // A timeout of -1 lets the request wait without limit, unlike the fixed five-minute
            // limit in GetBIMImportFiles.
            clientPreview.Timeout = -1;
            var requestPreview = new RestRequest(Method.GET);

            IRestResponse previewResponse = clientPreview.Execute(requestPreview);
            // The body is deserialized whatever the status code; of all these methods, only
            // GetBIMImportFiles looks at StatusCode before parsing.
            preview = JsonConvert.DeserializeObject<BIMImportPreview>(previewResponse.Content);

            SharedBIMImportPreview response = new SharedBIMImportPreview();
            response.CopyData(preview);

            string jsonResponseObject = JsonConvert.SerializeObject(response);
            // The handler receives the JSON text, and its FilePath becomes the result that the
            // caller picks up.
            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Logs on with an email and password through ResourceClientManager and writes the returned
        /// signature as plain text, not JSON.
        /// </summary>
        internal void GetResourceClientManagerSignature(string[] args)
        {
            string rootUri = args[0];
            string email = args[1];
            string password = args[2];

            ResourceClientManager resourceClientManager = new ResourceClientManager();
            // RootUri is assigned before Logon is called, so the manager has its target address
            // when the logon runs.
            resourceClientManager.RootUri = rootUri;
            LogonResult logonResult = resourceClientManager.Logon(email, password);
            // The manager is discarded when the method ends, so the transfer file is the only
            // place the signature survives.
            resourceClientManager.Signature = logonResult.Signature;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(resourceClientManager.Signature);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Fetches a single integer level and writes it as plain digits; a body of 3 becomes the
        /// int 3 and then the text "3".
        /// </summary>
        internal void GetDeltaAsBuiltMaximumLevelComparison(string[] args)
        {
            string rootUri = args[0];
            string signature = args[1];

            int houseDeltaAsBuiltMaxCompareLevel = 0;

            var client = new RestClient(rootUri + "/builderbom/GetDeltaAsBuiltMaximumLevelComparison?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.GET);

            IRestResponse response = client.Execute(request);
            // int.Parse accepts only plain integer text, so a quoted number, an empty body or an
            // error page throws FormatException.
            houseDeltaAsBuiltMaxCompareLevel = int.Parse(response.Content);

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(houseDeltaAsBuiltMaxCompareLevel.ToString());
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Needs URL, signature and user name; the user name is placed in the path, so the server
        /// picks the active jobs for that user.
        /// </summary>
        internal void GetAllActiveJobsFromPipeline(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string userName = args[2];

            ObservableCollection<Job> sharedJobs = new ObservableCollection<Job>();
            var client = new RestClient(apiUrl + "/jobs/GetAllActiveJobs/" + userName + "?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.GET);
            // These JSON headers are sent even though a GET carries no body; they tell the server
            // which response format to use.
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");

            IRestResponse sharedJobsResponse = client.Execute(request);
            sharedJobs = JsonConvert.DeserializeObject<ObservableCollection<Job>>(sharedJobsResponse.Content);

            ObservableCollection<SharedJob> sharedJobsOutput = new ObservableCollection<SharedJob>();
            // Each Job becomes a SharedJob in server order; an empty array from the server
            // produces an empty JSON array in the output.
            foreach (Job job in sharedJobs)
            {
                SharedJob sharedJob = new SharedJob();
                sharedJob.CopyData(job);
                sharedJobsOutput.Add(sharedJob);
            }

            string jsonResponseObject = JsonConvert.SerializeObject(sharedJobsOutput);
            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Needs only URL and signature; it returns every house the server lists, converted one by
        /// one into SharedHouse.
        /// </summary>
        internal void GetAllHousesFromPipeline(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];

            ObservableCollection<House> sharedHouses = new ObservableCollection<House>();
            var client = new RestClient(apiUrl + "/houses/GetAllHouses?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");

            IRestResponse sharedHousesResponse = client.Execute(request);
            sharedHouses = JsonConvert.DeserializeObject<ObservableCollection<House>>(sharedHousesResponse.Content);

            ObservableCollection<SharedHouse> sharedHousesOutput = new ObservableCollection<SharedHouse>();
            foreach (House house in sharedHouses)
            {
                SharedHouse sharedHouse = new SharedHouse();
                sharedHouse.CopyData(house);
                sharedHousesOutput.Add(sharedHouse);
            }

            string jsonResponseObject = JsonConvert.SerializeObject(sharedHousesOutput);
            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Fetches the server version and writes it as bare text for the caller.
        /// </summary>
        internal void GetVersion(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string clientVersion;

            var client = new RestClient(apiUrl + "/General/GetVersion?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");

            IRestResponse response = client.Execute(request);
            // The server returns a JSON string, so deserializing to string strips the quotes; a
            // body of "\"abc\"" yields abc.
            clientVersion = JsonConvert.DeserializeObject<string>(response.Content);

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(clientVersion);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// The third argument is JSON for a SharedBIMImport, which is converted, posted to
        /// ImportBIMQuantities, and answered with the raw response body.
        /// </summary>
        internal void SendProductsToPipeline(string[] args) 
        {
            string apiUrl = args[0];
            string signature = args[1];
            string bIMImport = args[2];


            SharedBIMImport sharedMOMToImport = JsonConvert.DeserializeObject<SharedBIMImport>(bIMImport);

            // Transform shared objects into real ones: Not the other way around (as intended)
            BIMImport MOMToImport = new BIMImport();
            MOMToImport.CopyData(sharedMOMToImport);

            // The signature travels in the query string, while the import data is sent in the POST
            // body.
            var client = new RestClient(apiUrl + "/builderbom/ImportBIMQuantities?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.POST);
            request.AddHeader("Content-Type", "application/json");
            string parameter = JsonConvert.SerializeObject(MOMToImport);

            // With ParameterType.RequestBody, RestSharp uses the parameter name as the body's
            // content type and the value as the body text.
            request.AddParameter("application/json", parameter, ParameterType.RequestBody);
            IRestResponse response = client.Execute(request);

            // The response body is passed on unparsed, so the caller sees whatever the server
            // sent, including error text.
            string responseOutput = response.Content;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(responseOutput);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Needs URL, signature and house id; the groups for that house are converted one by one
        /// into SharedComparisonGroup.
        /// </summary>
        internal void GetHouseComparisonGroupsFromPipeline(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string houseId = args[2];

            ObservableCollection<ComparisonGroup> houseComparisons = new ObservableCollection<ComparisonGroup>();

            var client = new RestClient(apiUrl + "/builderbom/GetComparisonGroups/" + houseId + "?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.GET);

            IRestResponse response = client.Execute(request);
            houseComparisons = JsonConvert.DeserializeObject<ObservableCollection<ComparisonGroup>>(response.Content);

            ObservableCollection<SharedComparisonGroup> output = new ObservableCollection<SharedComparisonGroup>();
            foreach (ComparisonGroup comparisonGroup in houseComparisons)
            {
                SharedComparisonGroup group = new SharedComparisonGroup();
                group.CopyData(comparisonGroup);
                output.Add(group);
            }

            string jsonResponseObject = JsonConvert.SerializeObject(output);
            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Needs URL, signature and house id. Unlike the other calls it limits the wait and checks
        /// the status before parsing. It reports a failure as a one-element list, so callers always
        /// get the same JSON shape.
        /// </summary>
        internal void GetBIMImportFiles(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string houseId = args[2];

            ObservableCollection<SharedBIMImportFile> output = new ObservableCollection<SharedBIMImportFile>();
            ObservableCollection<BIMImportFile> QTFiles = new ObservableCollection<BIMImportFile>();
            var client = new RestClient(apiUrl + "/builderbom/GetBIMImportFile/" + houseId + "?Signature=" + signature);
            client.Timeout = 300000; //5mins 
            var request = new RestRequest(Method.GET);
            IRestResponse response = client.Execute(request);

            bool continueProcess = true;

            // StatusCode 0 means no HTTP response arrived, for example when the five-minute limit
            // ran out or the connection failed. The message goes into FileName of a placeholder
            // entry.
            if (response.StatusCode == 0)
            {
                SharedBIMImportFile error = new SharedBIMImportFile();
                error.FileName = "Pipeline timed out";
                output.Add(error);
                continueProcess = false;
            }
            else if(response.StatusCode.ToString() == "NotFound")
            {
                // A 404 is reported as the site being unreachable; any other status, such as 500,
                // falls through to deserialization below.
                SharedBIMImportFile error = new SharedBIMImportFile();
                error.FileName = "Unable to reach Pipeline site";
                output.Add(error);
                continueProcess = false;
            }

            // Writes the one-entry error list and returns early, so the possibly empty or non-JSON
            // body is never parsed.
            if(continueProcess == false)
            {
                string jsonResponseObject = JsonConvert.SerializeObject(output);
                TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
                PipelineOutput = transferDataFileHandler.FilePath;
                return;

            }

            // On this path output is still empty, so the result holds only the files the server
            // returned.
            QTFiles = JsonConvert.DeserializeObject<ObservableCollection<BIMImportFile>>(response.Content);

            foreach(BIMImportFile file in QTFiles)
            {
                SharedBIMImportFile item = new SharedBIMImportFile();
                item.CopyData(file);
                output.Add(item);
            }

            string jsonResponseObj = JsonConvert.SerializeObject(output);
            TransferDataFileHandler transferDataFile = new TransferDataFileHandler(jsonResponseObj);
            PipelineOutput = transferDataFile.FilePath;
        }

        /// <summary>
        /// Needs four arguments; the house id goes in the path and the comparison group id in the
        /// JSON body of the DELETE request.
        /// </summary>
        internal void DeleteComparisonGroup(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string houseId = args[2];
            string cmprGrp_Id = args[3];

            var client = new RestClient(apiUrl + "/builderbom/DeleteImportComparisonGroup/" + houseId + "?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.DELETE);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");
            // The body is built by hand. An id of 42 gives {"ImportComparisonGroups_Id":"42"},
            // laid out with CRLF and a tab.
            request.AddParameter("application/json; charset=utf-8", "{\r\n\t\"ImportComparisonGroups_Id\":\"" + cmprGrp_Id + "\"\r\n}", ParameterType.RequestBody);

            IRestResponse response = client.Execute(request);
            string responseOutput = response.Content;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(responseOutput);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Deletes an import by id carried in the path alone; no body is sent, and the raw response
        /// text becomes the output.
        /// </summary>
        internal void DeleteBIMImportById(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string bIMImport_Id = args[2];

            var client = new RestClient(apiUrl + "/builderbom/DeleteBIMImportById/" + bIMImport_Id + "?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.DELETE);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");

            IRestResponse response = client.Execute(request);
            string responseOutput = response.Content;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(responseOutput);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Needs four arguments. The fourth is JSON for a SharedComparisonGroup, which is converted
        /// and posted to AddUpdateComparisonGroup for the given house.
        /// </summary>
        internal void SetHouseComparisonGroupToPipeline(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string houseId = args[2];
            string comparisonGroup = args[3];

            SharedComparisonGroup sharedHouseComparison = JsonConvert.DeserializeObject<SharedComparisonGroup>(comparisonGroup);

            // Transform shared objects into real ones: Not the other way around (as intended)
            ComparisonGroup houseComparison = new ComparisonGroup();
            houseComparison.CopyData(sharedHouseComparison);
            // The entity is serialized before the client is built; the order has no effect because
            // neither step depends on the other.
            string parameter = JsonConvert.SerializeObject(houseComparison);

            var client = new RestClient(apiUrl + "/builderbom/AddUpdateComparisonGroup/" + houseId + "?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.POST);
            request.AddHeader("Content-Type", "application/json");

            request.AddParameter("application/json", parameter, ParameterType.RequestBody);
            IRestResponse response = client.Execute(request);
            string responseOutput = response.Content;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(responseOutput);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// The third argument is JSON for SharedBIMImportCalculateComparisonData. It is converted
        /// to the server type and posted to InitiateComparison, and the raw reply becomes the
        /// output.
        /// </summary>
        internal void InitiateComparisonInPipeline(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string calculateComparisonData = args[2];

            SharedBIMImportCalculateComparisonData sharedBIMImportCalculateComparisonData = JsonConvert.DeserializeObject<SharedBIMImportCalculateComparisonData>(calculateComparisonData);

            // Transform shared objects into real ones: Not the other way around (as intended)
            BIMImportCalculateComparisonData bIMImportCalculateComparisonData = new BIMImportCalculateComparisonData();
            bIMImportCalculateComparisonData.CopyData(sharedBIMImportCalculateComparisonData);

            var client = new RestClient(apiUrl + "/builderbom/InitiateComparison?Signature=" + signature);
            client.Timeout = -1;
            var request = new RestRequest(Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddHeader("Accept", "application/json");
            string parameter = JsonConvert.SerializeObject(bIMImportCalculateComparisonData);

            request.AddParameter("application/json", parameter, ParameterType.RequestBody);
            IRestResponse response = client.Execute(request);

            // No status check is made, so an error reply is written to the transfer file just like
            // a success.
            string houseAssemblyInitiateOutput = response.Content;

            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(houseAssemblyInitiateOutput);
            PipelineOutput = transferDataFileHandler.FilePath;
        }

        /// <summary>
        /// Makes two GETs for the same house, options first and then elevations. Both deserialize
        /// to StructuralHouseOption and are merged into one list.
        /// </summary>
        internal void GetStructuralHouseOptions(string[] args)
        {
            string apiUrl = args[0];
            string signature = args[1];
            string houseId = args[2];

            ObservableCollection<StructuralHouseOption> structuralHouseOptions = new ObservableCollection<StructuralHouseOption>();
            var structuralHouseOptionsClient = new RestClient(apiUrl + "/houses/GetHouseOptions/" + houseId + "?Signature=" + signature);
            structuralHouseOptionsClient.Timeout = -1;
            var structuralHouseOptionsRequest = new RestRequest(Method.GET);
            structuralHouseOptionsRequest.AddHeader("Content-Type", "application/json; charset=utf-8");
            structuralHouseOptionsRequest.AddHeader("Accept", "application/json");

            IRestResponse structuralHouseOptionsResponse = structuralHouseOptionsClient.Execute(structuralHouseOptionsRequest);
            structuralHouseOptions = JsonConvert.DeserializeObject<ObservableCollection<StructuralHouseOption>>(structuralHouseOptionsResponse.Content);

            ObservableCollection<StructuralHouseOption> structuralHouseElevations = new ObservableCollection<StructuralHouseOption>();
            var structuralHouseElevationClient = new RestClient(apiUrl + "/houses/GetHouseElevations/" + houseId + "?Signature=" + signature);
            structuralHouseElevationClient.Timeout = -1;
            // This second request sends no JSON headers, unlike the options request above.
            var structuralHouseElevationRequest = new RestRequest(Method.GET);

            IRestResponse structuralHouseElevationResponse = structuralHouseElevationClient.Execute(structuralHouseElevationRequest);
            structuralHouseElevations = JsonConvert.DeserializeObject<ObservableCollection<StructuralHouseOption>>(structuralHouseElevationResponse.Content);

            ObservableCollection<StructuralHouseOption> allStructuralHouseOptions = new ObservableCollection<StructuralHouseOption>();

            // Options are added before elevations, so with 2 options and 3 elevations the output
            // has 5 entries with the options in the first two places.
            foreach (StructuralHouseOption structuralHouseOption in structuralHouseOptions)
            {
                allStructuralHouseOptions.Add(structuralHouseOption);
            }
            foreach (StructuralHouseOption structuralHouseElevation in structuralHouseElevations)
            {
                allStructuralHouseOptions.Add(structuralHouseElevation);
            }

            // Every merged entry is converted into SharedStructuralHouseOption, and this list is
            // serialized as the single output.
            ObservableCollection<SharedStructuralHouseOption> structuralHouseOptionsOutput = new ObservableCollection<SharedStructuralHouseOption>();
            foreach (StructuralHouseOption option in allStructuralHouseOptions)
            {
                SharedStructuralHouseOption sharedOption = new SharedStructuralHouseOption();
                sharedOption.CopyData(option);
                structuralHouseOptionsOutput.Add(sharedOption);
            }

            string jsonResponseObject = JsonConvert.SerializeObject(structuralHouseOptionsOutput);
            TransferDataFileHandler transferDataFileHandler = new TransferDataFileHandler(jsonResponseObject);
            PipelineOutput = transferDataFileHandler.FilePath;
        }
    }
}
