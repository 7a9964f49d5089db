/*
 * Price of one option for one house-in-community under a dependent condition held as text,
 * identified by its own id plus the option and house-in-community ids; AvailableSalesOption
 * carries a list of these.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class OptionConditionPrice
    {
        [DataMember]
        public int OptionHouseCommunityConditionsId { get; set; }

        [DataMember]
        public int OptionsId { get; set; }

        [DataMember]
        public int HousesInCommunityId { get; set; }

        [DataMember]
        public string OptionHouseCommunityConditionsDependentCondition { get; set; }

        [DataMember]
        public decimal OptionHouseCommunityConditionsPrice { get; set; }
    }
}
