/*
 * Flat, serializable row for one approved scenario and its community, house, job and lot. It holds
 * the scenario's approval, creation and save times, its reference number, the owning user's id and
 * name parts, and the job start date. It can be created empty, with every member at its default,
 * or filled in one call through the positional constructor, which copies each argument to the
 * property of the same name.
 */
using System;
using System.Runtime.Serialization;


namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class OpenApprovedScenarios
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public int CommunityId { get; set; }

        [DataMember]
        public string CommunityName { get; set; }

        [DataMember]
        public string CommunityPhase { get; set; }

        [DataMember]
        public int HouseId { get; set; }

        [DataMember]
        public string HouseName { get; set; }

        [DataMember]
        public int JobId { get; set; }

        [DataMember]
        public string JobName { get; set; }

        [DataMember]
        public int LotId { get; set; }

        [DataMember]
        public string LotNumber { get; set; }

        [DataMember]
        public string LotAddress { get; set; }

        [DataMember]
        public DateTime ScenarioDateApproved { get; set; }

        [DataMember]
        public DateTime ScenarioDateCreated { get; set; }

        [DataMember]
        public DateTime ScenarioDateSaved { get; set; }

        [DataMember]
        public string ScenarioReferenceNumber { get; set; }

        [DataMember]
        public Guid UserId { get; set; }

        [DataMember]
        public string Username { get; set; }

        [DataMember]
        public string Username_First { get; set; }

        [DataMember]
        public string Username_Last { get; set; }

        [DataMember]
	    public DateTime JobStartDate { get; set; }

        /// <summary>
        /// Leaves ints at 0, strings null, dates at DateTime.MinValue and UserId at Guid.Empty.
        /// </summary>
        public OpenApprovedScenarios()
        {

        }

        /// <summary>
        /// Arguments are positional and follow the property order. Swapping two values of the same
        /// type, such as CommunityName and CommunityPhase or two of the three scenario dates, still
        /// compiles but puts the value in the wrong property.
        /// </summary>
        public OpenApprovedScenarios(int Id, int ScenarioId, int CommunityId, string CommunityName, string CommunityPhase, int HouseId,
            string HouseName, int JobId, string JobName, int LotId, string LotNumber, string LotAddress, DateTime ScenarioDateApproved,
            DateTime ScenarioDateCreated, DateTime ScenarioDateSaved, string ScenarioReferenceNumber, Guid UserId, string Username, 
            string Username_First, string Username_Last, DateTime JobStartDate)
        {
            // Parameters have the same names as the properties, so this. is required. A bare Id =
            // Id would assign the parameter to itself and leave the property at 0.
            this.Id = Id;
            this.ScenarioId = ScenarioId;
            this.CommunityId = CommunityId;
            this.CommunityName = CommunityName;
            this.CommunityPhase = CommunityPhase;
            this.HouseId = HouseId;
            this.HouseName = HouseName;
            this.JobId = JobId;
            this.JobName = JobName;
            this.LotId = LotId;
            this.LotNumber = LotNumber;
            this.LotAddress = LotAddress;
            this.ScenarioDateApproved = ScenarioDateApproved;
            this.ScenarioDateCreated = ScenarioDateCreated;
            this.ScenarioDateSaved = ScenarioDateSaved;
            this.ScenarioReferenceNumber = ScenarioReferenceNumber;
            this.UserId = UserId;
            this.Username = Username;
            this.Username_First = Username_First;
            this.Username_Last = Username_Last;
            this.JobStartDate = JobStartDate;
        }

    }
}
