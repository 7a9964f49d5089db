/*
 * Extends BOMRecord with the id and number of the job the record belongs to.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]

    public class JobBOMRecord : BOMRecord
    {
        // Job Information
        [DataMember]
        public int Jobs_Id { get; set; }

        [DataMember]
        public string Jobs_Number { get; set; }
    }
}
