/*
 * Pairs a division id with a community id as a WCF data contract serialized under an empty XML
 * namespace.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.DivisionEntities
{
    /// <summary>
    /// A WCF service data contract.
    /// </summary>
    [DataContract(Namespace = "")]
    public class CommunityToDivision
    {
        [DataMember]
        public int Divisions_Id { get; set; }

        [DataMember]
        public int Communities_Id { get; set; }
    }
}
