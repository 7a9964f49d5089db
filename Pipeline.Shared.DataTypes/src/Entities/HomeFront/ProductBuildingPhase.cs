/*
 * WCF data contract that flattens one product together with its building phase, unit and phase
 * type into a single record, with each value as a separate property rather than a nested object.
 * All members are serialized under an empty namespace, with element names taken from the property
 * names.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.HomeFront
{
    /// <summary>
    /// A WCF service data contract.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ProductBuildingPhase
    {
        [DataMember]
        public int ProductId { get; set; }

        [DataMember]
        public string ProductName { get; set; }

        [DataMember]
        public string ProductDescription { get; set; }

        [DataMember]
        public string ProductNotes { get; set; }

        [DataMember]
        public string ProductAccuracy { get; set; }

        /// <summary>
        /// Rounding is an int here, whereas HouseBOMRecord keeps it as the string Round.
        /// </summary>
        [DataMember]
        public int ProductRoundingRule { get; set; }

        [DataMember]
        public decimal ProductWaste { get; set; }

        [DataMember]
        public int ProductUnitId { get; set; }

        [DataMember]
        public string ProductUnitName { get; set; }

        [DataMember]
        public string ProductUnitAbbreviation { get; set; }

        [DataMember]
        public bool ProductSupplementalToBid { get; set; }

        [DataMember]
        public decimal ProductProjectedCost { get; set; }

        [DataMember]
        public int BuildingPhaseId { get; set; }

        [DataMember]
        public string BuildingPhaseName { get; set; }

        [DataMember]
        public string BuildingPhaseAbbreviatedName { get; set; }

        [DataMember]
        public string BuildingPhaseCode { get; set; }

        [DataMember]
        public string BuildingPhaseDescription { get; set; }

        /// <summary>
        /// Stored as an int, so fractional percentages cannot be carried.
        /// </summary>
        [DataMember]
        public int BuildingPhasePercent { get; set; }

        [DataMember]
        public int BuildingPhaseTypeId { get; set; }

        [DataMember]
        public string BuildingPhaseTypeName { get; set; }

        [DataMember]
        public bool BuildingPhaseTaxable { get; set; }

        /// <summary>
        /// Only the parent phase's name is carried, not its id, unlike the int
        /// POLineSnapshotData_BuildingPhaseParent in POReportByOptionModel.
        /// </summary>
        [DataMember]
        public string ParentBuildingPhaseName { get; set; }
    }
}
