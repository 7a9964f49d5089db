/*
 * Pairs one House with one Community and records a price, notes and a list of integers in
 * AllowableLots.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class CommunitySpecificHouse
    {
        /// <summary>
        /// There is no initializer, so the list is null until set, and stays null after
        /// deserialization if its element is absent.
        /// </summary>
        [DataMember]
        public List<int> AllowableLots { get; set; }

        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public decimal Price { get; set; }

        [DataMember]
        public House House { get; set; }

        [DataMember]
        public Community Community { get; set; }

        [DataMember]
        public string Notes { get; set; }
    }
}
