/*
 * Extends BOMRecord with the id, name and code of a community and of a house. Any base-class data
 * members are written first, then this class's members in alphabetical order, since none sets
 * Order.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]

    public class HouseBOMRecord : BOMRecord
    {
        // Community Information
        [DataMember]
        public int Communities_Id { get; set; }

        [DataMember]
        public string Communities_Name { get; set; }

        [DataMember]
        public string Communities_Code { get; set; }

        // House Information
        [DataMember]
        public int Houses_Id { get; set; }

        [DataMember]
        public string Houses_Name { get; set; }

        [DataMember]
        public string Houses_Code { get; set; }
    }
}
