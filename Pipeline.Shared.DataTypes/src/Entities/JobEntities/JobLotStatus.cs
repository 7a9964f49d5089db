/*
 * WCF data contract tying a job id to a lot id and a lot status category id, all as ints.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.JobEntities
{
    [DataContract(Namespace = "")]
    public class JobLotStatus
    {
        [DataMember]
        public int JobId { get; set; }
        [DataMember]
        public int LotStatusCategoryId { get; set; }
        [DataMember]
        public int LotId { get; set; }
    }
}
