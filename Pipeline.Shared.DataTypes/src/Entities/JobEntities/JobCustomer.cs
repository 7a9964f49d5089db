/*
 * Links a string job id to a customer Guid; JobLotStatus and JobToSpecSale type JobId as int.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.JobEntities
{
    [DataContract(Namespace = "")]
    public class JobCustomer
    {
        [DataMember]
        public string JobId { get; set; }
        [DataMember]
        public Guid CustomerId { get; set; }
    }
}
