// Stand-in for PCON.Revit.API.Models of the Pipeline Connect add-in: the option-set configuration an as-built
// collect is tagged with.
using System.Collections.Generic;

namespace PCON.Revit.API.Models
{
    public class Configuration
    {
        public string name { get; set; }
        public string code { get; set; }
        public string description { get; set; }
        public List<OptionInformation> options { get; set; } = new List<OptionInformation>();
    }

    public class OptionInformation
    {
        public string code { get; set; }
        public string description { get; set; }
    }
}
