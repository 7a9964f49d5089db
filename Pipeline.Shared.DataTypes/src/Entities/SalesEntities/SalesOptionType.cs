/*
 * Extends OptionType with five more serializable members: a sort order, a PId integer, a
 * visibility flag, a display name and a FlexPlan flag. Each added member sets EmitDefaultValue =
 * true, so zero and false values are still written.
 */
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class SalesOptionType : OptionType
    {
        [DataMember(EmitDefaultValue = true)]
        public int SortOrder { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public int PId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public bool IsPathwayVisible { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DisplayName { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public bool FlexPlan { get; set; }
    }
}
