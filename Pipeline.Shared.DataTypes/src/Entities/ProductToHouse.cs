/*
 * Flattened row describing one product placed on a house. It holds the link's own ids, parameters,
 * dependent condition and quantity, then ids plus names or codes for the product, building phase,
 * house, option, source, style, manufacturer and use, and an original building phase id. Most ids
 * are strings, but OriginalBuildingPhaseId and UseId are ints, so comparing them with the string
 * ids needs a conversion.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class ProductToHouse
    {
        /// <summary>
        /// DataContractSerializer does not run constructors when deserializing, so setup placed
        /// here would not apply to received objects.
        /// </summary>
        public ProductToHouse()
        { }

        // ProductToHouse Fields
        [DataMember]
        public string ProductToHouseId { get; set; }

        [DataMember]
        public string ProductToBuildingPhaseId { get; set; }

        [DataMember]
        public string ProductToStyleId { get; set; }

        [DataMember]
        public string ProductToHouseParameters { get; set; }

        [DataMember]
        public string ProductToHouseDependentCondition { get; set; }

        /// <summary>
        /// Decimal, so fractional quantities such as 2.5 are kept exactly.
        /// </summary>
        [DataMember]
        public decimal ProductToHouseQuantity { get; set; }

        // Product Fields
        [DataMember]
        public string ProductId { get; set; }

        [DataMember]
        public string ProductName { get; set; }

        [DataMember]
        public string ProductCode { get; set; }

        // BuildingPhase Fields
        [DataMember]
        public string BuildingPhaseId { get; set; }

        [DataMember]
        public string BuildingPhaseName { get; set; }

        [DataMember]
        public string BuildingPhaseCode { get; set; }

        // House Fields
        [DataMember]
        public string HouseId { get; set; }

        [DataMember]
        public string HouseName { get; set; }

        [DataMember]
        public string HouseNumber { get; set; }

        // Option Fields
        [DataMember]
        public string OptionId { get; set; }

        [DataMember]
        public string OptionName { get; set; }

        [DataMember]
        public string OptionCode { get; set; }

        // Source Fields
        [DataMember]
        public string SourceId { get; set; }

        [DataMember]
        public string SourceName { get; set; }

        // Style Fields
        [DataMember]
        public string StyleId { get; set; }

        [DataMember]
        public string StyleName { get; set; }

        // Manufacturer Fields
        [DataMember]
        public string ManufacturerId { get; set; }

        [DataMember]
        public string ManufacturerName { get; set; }

        // OriginalPhase Fields
        [DataMember]
        public int OriginalBuildingPhaseId { get; set; }

        [DataMember]
        public int UseId { get; set; }

        [DataMember]
        public string UseName { get; set; }
    }
}
