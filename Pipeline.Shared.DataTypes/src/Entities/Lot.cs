/*
 * Describes one lot in a community: identifiers, pricing, size, address, map coordinates and
 * display status, plus the ids of the plans allowed on it.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class Lot
    {
        /// <summary>
        /// DataContractSerializer runs no constructor, so this list is null after deserialization
        /// when its element is absent.
        /// </summary>
        [DataMember]
        public List<int> AllowablePlans { get; set; }
        [DataMember]
        public int LotID { get; set; }
        [DataMember]
        public string LotNum { get; set; }
        [DataMember]
        public int CommunityId { get; set; }
        /// <summary>
        /// This id is a short, unlike the int ids around it, so values above 32767 do not fit.
        /// </summary>
        [DataMember]
        public short CommunityPhaseId { get; set; }
        [DataMember]
        public int CommunityStatusCategoryId { get; set; }
        [DataMember]
        public decimal LotCost { get; set; }
        [DataMember]
        public decimal LotPremium { get; set; }
        [DataMember]
        public decimal LotMarkup { get; set; }
        /// <summary>
        /// The total is stored as its own member; this class does not add cost, premium and markup
        /// to produce it.
        /// </summary>
        [DataMember]
        public decimal LotTotal { get; set; }
        [DataMember]
        public decimal LotAcre { get; set; }
        [DataMember]
        public decimal LotWidth { get; set; }
        [DataMember]
        public decimal LotDepth { get; set; }
        [DataMember]
        public string LotAddress { get; set; }
        [DataMember]
        public string LotCity { get; set; }
        [DataMember]
        public string LotState { get; set; }
        [DataMember]
        public string LotZip { get; set; }
        /// <summary>
        /// Coordinates are kept as decimals. The latitude member is spelled Lotlat, and that exact
        /// spelling is its serialized element name.
        /// </summary>
        [DataMember]
        public decimal Lotlat { get; set; }
        [DataMember]
        public decimal LotLong { get; set; }
        [DataMember]
        public int LotStatusSystem_Id { get; set; }
        [DataMember]
        public int LotStatusCategories_Id { get; set; }
        [DataMember]
        public int LotIcons_Id { get; set; }
        [DataMember]
        public string LotStatusSales_Name { get; set; }
        [DataMember]
        public string LotStatusSystem_Name { get; set; }
        [DataMember]
        public int LotIconSets_Id { get; set; }
        [DataMember]
        public string LotIcons_File { get; set; }
        [DataMember]
        public bool IsSelectable { get; set; }
    }
}
