/*
 * Carries the JobLotStatus fields plus a customer Guid as a separate type with no shared base, so
 * values are copied field by field.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.JobEntities
{
    [DataContract(Namespace = "")]
    public class JobToSpecSale
    {
        [DataMember]
        public int JobId { get; set; }
        [DataMember]
        public int LotStatusCategoryId { get; set; }
        [DataMember]
        public int LotId { get; set; }
        [DataMember]
        public Guid CustomerId { get; set; }
    }
}
