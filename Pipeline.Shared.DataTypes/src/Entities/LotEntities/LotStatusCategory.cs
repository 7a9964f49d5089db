/*
 * WCF data contract pairing a community status category id and a lot status category id with a
 * sales name and a lot id.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.LotEntities
{
    [DataContract(Namespace = "")]
    public class LotStatusCategory
    {
        [DataMember]
        public int CommunityStatusCategoryId { get; set; }

        [DataMember]
        public int LotStatusCategoryId { get; set; }

        [DataMember]
        public string StatusSalesName { get; set; }

        [DataMember]
        public int Lots_Id { get; set; }
    }
}
