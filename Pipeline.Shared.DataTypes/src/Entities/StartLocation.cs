/*
 * Describes a location together with its parent's id, name, path and email flattened into the same
 * object, so one level of hierarchy travels without nesting.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class StartLocation
    {
        [DataMember]
        public int LocationId { get; set; }
        [DataMember]
        public string LocationName { get; set; }
        [DataMember]
        public string LocationPath { get; set; }
        [DataMember]
        public string LocationEmail { get; set; }
        /// <summary>
        /// Only one parent level is held here.
        /// </summary>
        [DataMember]
        public int ParentLocationId { get; set; }
        [DataMember]
        public string ParentLocationName { get; set; }
        [DataMember]
        public string ParentLocationPath { get; set; }
        [DataMember]
        public string ParentLocationEmail { get; set; }
    }
}
