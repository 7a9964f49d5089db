/*
 * Serializable snapshot of a scenario. It holds the scenario's ids, number, owner, dates and
 * approval state, the full Community, House and Lot, the chosen standard and custom options,
 * concessions, custom fields and sales contracts. House and lot prices are kept as separate
 * captured, modified and live values, and each captured or modified value has its own date. No
 * list member is initialized, so each list is null unless it is set or present in the serialized
 * data.
 */
using Pipeline.Shared.DataTypes.Entities.MiscEntities;
using Pipeline.Shared.DataTypes.Entities.SalesEntities;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class FullScenario
    {
        [DataMember]
        public int ScenarioId { get; set; }

        /// <summary>
        /// Int16, so scenario numbers range from -32768 to 32767.
        /// </summary>
        [DataMember]
        public Int16 ScenarioNumber { get; set; }

        [DataMember]
        public int ScenarioParentId { get; set; }

        [DataMember]
        public string ScenarioReferenceNumber { get; set; }

        [DataMember]
        public Guid UserId { get; set; }

        [DataMember]
        public DateTime ScenarioDateCreated { get; set; }

        [DataMember]
        public DateTime ScenarioDateSaved { get; set; }

        /// <summary>
        /// DateTime is a value type, so a scenario that was never approved still carries a date
        /// here, DateTime.MinValue unless set; read it together with IsApproved.
        /// </summary>
        [DataMember]
        public DateTime ScenarioDateApproved { get; set; }

        [DataMember]
        public int ConfigurationsId { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }               //Approved User

        [DataMember]
        public int JobsId { get; set; }

        [DataMember]
        public int Reversed { get; set; }

        [DataMember]
        public Community Community { get; set; }

        [DataMember]
        public House House { get; set; }

        [DataMember]
        public Lot Lot { get; set; }

        [DataMember]
        public List<ScenarioOptionFull> ScenarioOptionsFull { get; set; }

        [DataMember]
        public List<ScenarioCustomOptionFull> ScenarioCustomOptionsFull { get; set; }

        [DataMember]
        public decimal ScenarioHousePriceCaptured { get; set; }

        [DataMember]
        public DateTime ScenarioHousePriceCapturedDate { get; set; }

        [DataMember]
        public decimal ScenarioHousePriceModified { get; set; }

        [DataMember]
        public DateTime ScenarioHousePriceModifiedDate { get; set; }

        [DataMember]
        public decimal ScenarioHousePriceLive { get; set; }

        [DataMember]
        public decimal ScenarioLotPriceCaptured { get; set; }

        [DataMember]
        public DateTime ScenarioLotPriceCapturedDate { get; set; }

        [DataMember]
        public decimal ScenarioLotPriceLive { get; set; }  

        /// <summary>
        /// Int16, unlike the int ids elsewhere in this class, so values above 32767 do not fit.
        /// </summary>
        [DataMember]
        public Int16 ScenarioCommunityPhaseId { get; set; }

        [DataMember]
        public List<ScenarioConcession> ScenarioConcessions { get; set; }

        [DataMember]
        public List<ScenarioCustomField> ScenarioCustomFields { get; set; }

        [DataMember]
        public Guid ScenarioApprovedBy { get; set; }

        [DataMember]
        public string ScenarioApprovedByUsername { get; set; }

        /// <summary>
        /// The approver's user name and first and last names travel beside the ScenarioApprovedBy
        /// Guid.
        /// </summary>
        [DataMember]
        public string ScenarioApprovedByUsername_First { get; set; }

        [DataMember]
        public string ScenarioApprovedByUsername_Last { get; set; }

        [DataMember]
        public List<SalesContracts> SalesContracts { get; set; }
    }
}
