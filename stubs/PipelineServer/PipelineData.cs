// Stand-in for the Pipeline server's database: the records its REST resources read and write, held in memory.
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Pipeline.Shared.DataTypes.Entities;

namespace PipelineServer
{
    public class PipelineData
    {
        /// <summary>User name → password of the users that may log on.</summary>
        public Dictionary<string, string> Users { get; set; } = new Dictionary<string, string>();
        public string Version { get; set; } = "1.0.0";
        public int DeltaAsBuiltMaximumLevelComparison { get; set; }
        public List<House> Houses { get; set; } = new List<House>();
        public List<Job> Jobs { get; set; } = new List<Job>();
        /// <summary>Options and elevations offered on the houses (StructuralOption.Elevation tells which).</summary>
        public List<StructuralHouseOption> HouseOptions { get; set; } = new List<StructuralHouseOption>();
        /// <summary>The catalogue a BIM import is checked against: product names, styles, uses.</summary>
        public List<Product> Products { get; set; } = new List<Product>();
        public List<Style> Styles { get; set; } = new List<Style>();
        public List<string> Uses { get; set; } = new List<string>();
        public List<BIMImport> BIMImports { get; set; } = new List<BIMImport>();
        public List<ComparisonGroup> ComparisonGroups { get; set; } = new List<ComparisonGroup>();

        public static PipelineData Load(string path)
        {
            return JsonConvert.DeserializeObject<PipelineData>(File.ReadAllText(path));
        }
    }
}
