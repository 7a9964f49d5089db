/*
 * Names a series by numeric id, title, code and description; no member is derived or validated.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class Series
    {
        [DataMember]
        public int SeriesId { get; set; }
        [DataMember]
        public string Title { get; set; }
        [DataMember]
        public string Code { get; set; }
        [DataMember]
        public string Description { get; set; }
    }
}
