using System;
using System.IO;
using Newtonsoft.Json;

namespace ZENRERO.Pipeline.SharedLib
{
    /// <summary>
    /// A transfer file carries a list of strings between PipelineIntegrator and PipelineShell:
    /// the arguments of a command one way, its result the other. The list is kept as a JSON array,
    /// so an item may hold spaces, line breaks or JSON of its own.
    /// </summary>
    public class TransferDataFileHandler
    {
        public string FilePath { get; }

        /// <summary>
        /// Writes the items to a new file in the temp folder.
        /// </summary>
        public TransferDataFileHandler(params string[] items)
        {
            FilePath = Path.Combine(Path.GetTempPath(), "PipelineTransfer_" + Guid.NewGuid().ToString("N") + ".json");
            File.WriteAllText(FilePath, JsonConvert.SerializeObject(items));
        }

        /// <summary>
        /// Opens a transfer file written before.
        /// </summary>
        public TransferDataFileHandler(FileInfo file)
        {
            FilePath = file.FullName;
        }

        public string[] Read()
        {
            return JsonConvert.DeserializeObject<string[]>(File.ReadAllText(FilePath)) ?? new string[0];
        }

        public string ReadFirstItem()
        {
            var items = Read();
            return items.Length > 0 ? items[0] : null;
        }
    }
}
