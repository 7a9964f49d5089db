// Stand-in for the Pipeline REST server: answers the routes PipelineShell (009) calls, as 017's contracts
// (ISecurityResource, IGeneralResource, IHouseResource, IJobResource, IBuilderBomResource) define them,
// from the in-memory PipelineData. Listens on the address it is given (127.0.0.1).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Pipeline.Shared.DataTypes.Entities;

namespace PipelineServer
{
    /// <summary>
    /// Runs an HttpListener on a background thread that reads each request body, answers it under
    /// one lock from the in-memory PipelineData, and writes back the status and a JSON body; a
    /// JsonException becomes 400 and any other failure 500. Routes are matched as the method plus
    /// the first two path segments after the prefix's path, with a trailing slash when a third
    /// segment, the id, follows. Logon is the only route answered without a Signature query value,
    /// and a failed logon still answers 200 with ValidUser false. A successful logon adds a new
    /// signature to a set, any other request without a known one gets 401, and unmatched routes get
    /// 404.
    /// </summary>
    public class PipelineServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _basePath;
        private readonly HashSet<string> _signatures = new HashSet<string>();
        private readonly object _lock = new object();

        public PipelineData Data { get; }

        /// <param name="prefix">Address to listen on, e.g. http://127.0.0.1:8085/ (ends with a slash).</param>
        public PipelineServer(string prefix, PipelineData data)
        {
            Data = data;
            _basePath = new Uri(prefix).AbsolutePath.TrimEnd('/');
            _listener.Prefixes.Add(prefix);
        }

        public void Start()
        {
            _listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }

                int status;
                string body;
                try
                {
                    string requestBody;
                    using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        requestBody = reader.ReadToEnd();
                    lock (_lock)
                        (status, body) = Answer(context.Request, requestBody);
                }
                catch (Exception ex)
                {
                    (status, body) = (ex is JsonException ? 400 : 500, JsonConvert.SerializeObject(ex.Message));
                }
                try
                {
                    var bytes = Encoding.UTF8.GetBytes(body ?? "");
                    context.Response.StatusCode = status;
                    context.Response.ContentType = "application/json; charset=utf-8";
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
                catch (Exception ex) when (ex is IOException || ex is HttpListenerException)
                {
                    // The client went away before the answer.
                }
            }
        }

        private (int, string) Answer(HttpListenerRequest request, string requestBody)
        {
            // {resource}/{operation} or {resource}/{operation}/{id}
            var segments = request.Url.AbsolutePath.Substring(_basePath.Length).Trim('/').Split('/');
            var route = request.HttpMethod + " " + segments[0] + "/" + (segments.Length > 1 ? segments[1] : "") + (segments.Length > 2 ? "/" : "");
            var id = segments.Length > 2 ? Uri.UnescapeDataString(segments[2]) : null;

            if (route == "POST security/logon")
                return Ok(Logon(JObject.Parse(requestBody)));

            if (!_signatures.Contains(request.QueryString["Signature"] ?? ""))
                return (401, "");

            switch (route)
            {
                case "GET General/GetVersion":
                    return Ok(Data.Version);
                case "GET houses/GetAllHouses":
                    return Ok(Data.Houses);
                case "GET houses/GetHouseOptions/":
                    return Ok(Data.HouseOptions.Where(o => o.House?.HouseId.ToString() == id && !o.StructuralOption.Elevation));
                case "GET houses/GetHouseElevations/":
                    return Ok(Data.HouseOptions.Where(o => o.House?.HouseId.ToString() == id && o.StructuralOption.Elevation));
                case "GET jobs/GetAllActiveJobs/":
                    return Ok(Data.Jobs.Where(j => !j.IsClosed && j.UserAccount?.UserName == id));
                case "GET builderbom/GetDeltaAsBuiltMaximumLevelComparison":
                    return Ok(Data.DeltaAsBuiltMaximumLevelComparison);
                case "POST builderbom/ImportBIMQuantities":
                    return Ok(ImportBIMQuantities(JsonConvert.DeserializeObject<BIMImport>(requestBody)));
                case "GET builderbom/GetBIMImportFile/":
                    return Ok(Data.BIMImports.Where(i => i.AssetId.ToString() == id).Select(i => new BIMImportFile
                    {
                        FileName = i.ImportName, TypeName = i.ImportType, SourceName = i.SourceName, ImportDate = i.ImportDate, BIMImport = i
                    }));
                case "GET builderbom/GetBIMImportPreview/":
                    var import = Data.BIMImports.FirstOrDefault(i => i.Id.ToString() == id);
                    return import == null ? (404, "") : Ok(Preview(import));
                case "DELETE builderbom/DeleteBIMImportById/":
                    return Ok(Data.BIMImports.RemoveAll(i => i.Id.ToString() == id) > 0);
                case "GET builderbom/GetComparisonGroups/":
                    return Ok(Data.ComparisonGroups.Where(g => g.Houses_Id == id));
                case "POST builderbom/AddUpdateComparisonGroup/":
                    return Ok(AddUpdateComparisonGroup(id, JsonConvert.DeserializeObject<ComparisonGroup>(requestBody)));
                case "DELETE builderbom/DeleteImportComparisonGroup/":
                    var groupId = JsonConvert.DeserializeObject<ComparisonGroup>(requestBody).ImportComparisonGroups_Id;
                    return Ok(Data.ComparisonGroups.RemoveAll(g => g.Houses_Id == id && g.ImportComparisonGroups_Id == groupId));
                case "POST builderbom/InitiateComparison":
                    var data = JsonConvert.DeserializeObject<BIMImportCalculateComparisonData>(requestBody);
                    return Ok((data.BIMImportIds ?? new List<int>()).Where(i => Data.BIMImports.Any(b => b.Id == i)).ToList());
            }
            return (404, "");
        }

        private static (int, string) Ok(object value) => (200, JsonConvert.SerializeObject(value));

        private LogonResult Logon(JObject credentials)
        {
            var userName = (string)credentials["username"];
            if (userName == null || !Data.Users.TryGetValue(userName, out var password) || password != (string)credentials["password"])
                return new LogonResult { ValidUser = false, ResultMessage = "Invalid user name or password" };

            var signature = Guid.NewGuid().ToString("N");
            _signatures.Add(signature);
            return new LogonResult { ValidUser = true, Signature = signature, ResultMessage = "Logged on" };
        }

        /// <summary>
        /// Keeps the import under a new id when its asset (AssetId) is a known house.
        /// </summary>
        private bool ImportBIMQuantities(BIMImport import)
        {
            if (!Data.Houses.Any(h => h.HouseId == import.AssetId))
                return false;
            import.Id = Data.BIMImports.Select(i => i.Id).DefaultIfEmpty(0).Max() + 1;
            if (string.IsNullOrEmpty(import.ImportDate))
                import.ImportDate = DateTime.Now.ToString("s");
            Data.BIMImports.Add(import);
            return true;
        }

        /// <summary>
        /// Lists what the import names that the Pipeline does not hold: options not offered on the
        /// house, products, styles (manufacturer and style) and uses not in the catalogue.
        /// </summary>
        private BIMImportPreview Preview(BIMImport import)
        {
            var preview = new BIMImportPreview { BIMImportId = import.Id };
            var optionNumbers = Data.HouseOptions.Where(o => o.House?.HouseId == import.AssetId).Select(o => o.StructuralOption.Number);
            foreach (var option in (import.Options ?? new List<BIMImportOption>()).Where(o => !optionNumbers.Contains(o.Code)))
                preview.BIMImportPreviewMissingOptions.Add(new BIMImportPreviewMissingOption { BIMImportOption_Name = option.Name, BIMImportOption_Code = option.Code });

            foreach (var product in import.Products ?? new List<BIMImportProduct>())
            {
                if (!Data.Products.Any(p => p.Name == product.Name))
                    preview.BIMImportPreviewMissingProducts.Add(new BIMImportPreviewMissingProduct
                    {
                        BIMImportProduct_Name = product.Name, BIMImportProduct_Manufacturer = product.Manufacturer, BIMImportProduct_Style = product.Style,
                        BIMImportProduct_Description = product.Description, BIMImportProduct_Unit = product.Unit
                    });
                if (!Data.Styles.Any(s => s.Name == product.Style && s.Manufacturer?.Name == product.Manufacturer)
                    && !preview.BIMImportPreviewMissingStyles.Any(s => s.BIMImportProduct_Style == product.Style && s.BIMImportProduct_Manufacturer == product.Manufacturer))
                    preview.BIMImportPreviewMissingStyles.Add(new BIMImportPreviewMissingStyle { BIMImportProduct_Manufacturer = product.Manufacturer, BIMImportProduct_Style = product.Style });
                if (!Data.Uses.Contains(product.Use) && !preview.BIMImportPreviewMissingUses.Contains(product.Use))
                    preview.BIMImportPreviewMissingUses.Add(product.Use);
            }
            return preview;
        }

        /// <summary>
        /// Adds the group to the house under a new id, or replaces the house's group of the same id;
        /// answers the group's id.
        /// </summary>
        private int AddUpdateComparisonGroup(string houseId, ComparisonGroup group)
        {
            group.Houses_Id = houseId;
            if (Data.ComparisonGroups.RemoveAll(g => g.Houses_Id == houseId && g.ImportComparisonGroups_Id == group.ImportComparisonGroups_Id) == 0)
                group.ImportComparisonGroups_Id = (Data.ComparisonGroups.Select(g => int.TryParse(g.ImportComparisonGroups_Id, out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
            Data.ComparisonGroups.Add(group);
            return int.Parse(group.ImportComparisonGroups_Id);
        }
    }
}
