/*
 * Flat WCF data contract for one bill-of-materials row, holding community, house, plan and option
 * text beside product, style, waste, rounding and quantity values. Every property carries
 * DataMember, so all are serialized under an empty namespace with element names equal to the
 * property names; renaming a property changes the wire format.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.HomeFront
{
    /// <summary>
    /// A WCF service data contract.
    /// </summary>
    [DataContract(Namespace = "")]
    public class HouseBOMRecord
    {
        [DataMember]
        public string Community { get; set; }

        [DataMember]
        public string CommunityCode { get; set; }

        [DataMember]
        public string House { get; set; }

        [DataMember]
        public string PlanNo { get; set; }

        [DataMember]
        public string Option { get; set; }

        [DataMember]
        public string OptionNumber { get; set; }

        [DataMember]
        public string OptionDescription { get; set; }

        [DataMember]
        public string OptionNote { get; set; }

        [DataMember]
        public string BuildingPhase { get; set; }

        [DataMember]
        public string Product { get; set; }

        [DataMember]
        public string Style { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public bool Supplemental { get; set; }

        [DataMember]
        public decimal Waste { get; set; }

        /// <summary>
        /// Round and Accuracy are strings here, while ProductBuildingPhase carries its rounding
        /// rule as an int, so moving values between the two needs a conversion.
        /// </summary>
        [DataMember]
        public string Round { get; set; }

        [DataMember]
        public string Accuracy { get; set; }

        [DataMember]
        public string Unit { get; set; }

        [DataMember]
        public decimal ProductQty { get; set; }

        [DataMember]
        public decimal WasteQty { get; set; }

        [DataMember]
        public decimal RoundingQty { get; set; }

        [DataMember]
        public decimal TotalQty { get; set; }

        [DataMember]
        public decimal Product_Cost { get; set; }
    }
}
