/*
 * Flat, serializable row for a scenario that is still open. It holds the scenario id, community,
 * house and lot details, creation and save times, the reference number, the owning user's id and
 * name parts, and a job start date. Unlike OpenApprovedScenarios it has no row Id, no job id or
 * name, and no approval date. It can be created empty or filled through the positional
 * constructor.
 */
using System;
using System.Runtime.Serialization;


namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class OpenScenarios
    {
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
        public int LotId { get; set; }

        [DataMember]
        public string LotNumber { get; set; }

        [DataMember]
        public string LotAddress { get; set; }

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
        /// Leaves every member at its type default, for example ScenarioId at 0 and UserId at
        /// Guid.Empty.
        /// </summary>
        public OpenScenarios()
        {

        }

        /// <summary>
        /// Takes sixteen arguments in property order. None of them is a job start date, so
        /// JobStartDate is set separately when it is needed.
        /// </summary>
        public OpenScenarios(int ScenarioId, int CommunityId, string CommunityName, string CommunityPhase, int HouseId, string HouseName,
            int LotId, string LotNumber, string LotAddress, DateTime ScenarioDateCreated, DateTime ScenarioDateSaved,
            string ScenarioReferenceNumber, Guid UserId, string Username, string Username_First, string Username_Last)
        {
            // Parameter names match the properties, so each assignment needs this. to reach the
            // property and not the parameter.
            this.ScenarioId = ScenarioId;
            this.CommunityId = CommunityId;
            this.CommunityName = CommunityName;
            this.CommunityPhase = CommunityPhase;
            this.HouseId = HouseId;
            this.HouseName = HouseName;
            this.LotId = LotId;
            this.LotNumber = LotNumber;
            this.LotAddress = LotAddress;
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
