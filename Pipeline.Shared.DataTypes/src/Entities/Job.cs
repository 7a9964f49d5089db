/*
 * Carries one job record as a data contract with no XML namespace. Scalar ids (LotId, HouseId,
 * CommunityId, ElevationId) sit alongside the matching nested House, Lot and Community objects, so
 * a receiver may get either or both.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class Job
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Number { get; set; }
        [DataMember]
        public string Customer { get; set; }
        [DataMember]
        public int LotId { get; set; }
        [DataMember]
        public int HouseId { get; set; }
        [DataMember]
        public int CommunityId { get; set; }
        [DataMember]
        public int ElevationId { get; set; }
        [DataMember]
        public string AdditionalOptions { get; set; }
        [DataMember]
        public Guid UserId { get; set; }
        [DataMember]
        public int Status { get; set; }
        [DataMember]
        public int Reversed { get; set; }
        /// <summary>
        /// The start and completion dates travel as strings rather than DateTime. Their format is
        /// whatever the sender wrote, and nothing here parses or checks it.
        /// </summary>
        [DataMember]
        public string StartDate { get; set; }
        [DataMember]
        public string CompletionDate { get; set; }
        [DataMember]
        public bool fp0 { get; set; }
        [DataMember]
        public bool fp1 { get; set; }
        [DataMember]
        public bool fp2 { get; set; }
        [DataMember]
        public Guid SalesId { get; set; }
        [DataMember]
        public decimal Price { get; set; }
        [DataMember]
        public string ImageOrig { get; set; }
        [DataMember]
        public string ImageThumb { get; set; }
        [DataMember]
        public int EstimateType { get; set; }
        [DataMember]
        public bool IsClosed { get; set; }
        [DataMember]
        public House House { get; set; }
        [DataMember]
        public Community Community { get; set; }
        [DataMember]
        public Lot Lot { get; set; }
        /// <summary>
        /// The serialized element is named StartsLocation after the property, although its type is
        /// StartLocation.
        /// </summary>
        [DataMember]
        public StartLocation StartsLocation { get; set; }
        [DataMember]
        public Series Series { get; set; }
        [DataMember]
        public UserAccount UserAccount { get; set; }
        [DataMember]
        public UserProfile Profile { get; set; }
        [DataMember]
        public StatusCategory StatusCategory { get; set; }
        /// <summary>
        /// This property has no DataMember, so DataContractSerializer leaves it out and it is empty
        /// after a round trip through the contract.
        /// </summary>
        public string Message { get; set; }
    }
}
