/*
 * Describes one numbered configuration of a Job, holding the whole Job object rather than its id,
 * with an approval flag and time.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class JobConfig
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public Job Job { get; set; }
        [DataMember]
        public int ConfigNumber { get; set; }
        [DataMember]
        public string ConfigRefNumber { get; set; }
        [DataMember]
        public bool IsApproved { get; set; }
        /// <summary>
        /// This is a non-nullable DateTime, so an unapproved configuration still carries a value,
        /// which is DateTime.MinValue unless it is set.
        /// </summary>
        [DataMember]
        public DateTime ApprovedTimestamp { get; set; }
    }
}
