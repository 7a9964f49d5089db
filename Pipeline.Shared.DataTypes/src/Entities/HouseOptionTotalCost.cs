/*
 * Flat report row giving one option's total cost for a house in a community, with names plus
 * numbers or codes for each, the option description and its dependent condition as text.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]

    public class HouseOptionTotalCost
    {
        [DataMember]
        public string HouseName { get; set; }
        [DataMember]
        public string HouseNumber { get; set; }
        [DataMember]
        public string OptionName { get; set; }
        [DataMember]
        public string OptionNumber { get; set; }
        [DataMember]
        public string DependentCondition { get; set; }
        [DataMember]
        public string OptionDescription { get; set; }
        [DataMember]
        public string CommunityName { get; set; }
        [DataMember]
		public string CommunityCode { get; set; }
		/// <summary>
		/// Decimal keeps base-10 amounts such as 0.10 exact, unlike double.
		/// </summary>
		[DataMember]
        public decimal TotalCost { get; set; }
    }
}
