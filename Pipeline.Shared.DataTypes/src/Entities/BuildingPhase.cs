/*
 * Serializable building phase record with its id, names, code, description, a percent, a phase
 * type and a taxable flag; ParentPhase links a phase to the one above it.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class BuildingPhase
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string AbbreviatedName { get; set; }

        [DataMember]
        public string Code { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public int Percent { get; set; }

        [DataMember]
        public BuildingPhaseType BuildingPhaseType { get; set; }

        [DataMember]
        public bool Taxable { get; set; }

        /// <summary>
        /// The contract does not set IsReference, so each parent is written as a nested copy, and a
        /// phase chain that loops back on itself cannot be serialized.
        /// </summary>
        [DataMember]
        public BuildingPhase ParentPhase { get; set; }
    }
}
