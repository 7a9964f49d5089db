/*
 * Sale aggregate that ties a sales community, lot and house to the chosen standard and custom
 * options. Both lists start null, as nothing initializes them.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
   [DataContract(Namespace = "")]
    public class Sale
    {
        [DataMember]
        public SalesCommunity Community { get; set; }
        [DataMember]
        public SalesLot Lot { get; set; }
        [DataMember]
        public SalesHouse House { get; set; }
        [DataMember]
        public List<SalesOption> OptionsList { get; set; }
        [DataMember]
        public List<SalesCustomOption> CustomOptionsList { get; set; }
    }
}
