/*
 * Describes one home tied to a House, Community and Lot, with price, notes, address, status
 * category, size and room details.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SpecHome
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public decimal Price { get; set; }
        [DataMember]
        public string Notes { get; set; }
        [DataMember]
        public string Address { get; set; }
        [DataMember]
        public int SpecStatusCategoriesId { get; set; }
        [DataMember]
        public House House { get; set; }
        [DataMember]
        public Community Community { get; set; }
        [DataMember]
        public Lot Lot { get; set; }
        /// <summary>
        /// IsModel flags the record as a model home; nothing else in the class changes with it.
        /// </summary>
        [DataMember]
        public bool IsModel { get; set; }
        [DataMember]
        public int BasementSQF { get; set; }
        [DataMember]
        public int FirstSQF { get; set; }
        [DataMember]
        public int SecondSQF { get; set; }
        [DataMember]
        public int GarageSQF { get; set; }
        [DataMember]
        public int HeatedSQF { get; set; }
        /// <summary>
        /// The square-footage members are stored independently, so TotalSQF and HeatedSQF are not
        /// computed here from the per-floor figures.
        /// </summary>
        [DataMember]
        public int TotalSQF { get; set; }
        [DataMember]
        public int Stories { get; set; }
        /// <summary>
        /// Bedrooms, Bathrooms and Garage are strings, so a value such as 2.5 passes as text.
        /// </summary>
        [DataMember]
        public string Bedrooms { get; set; }
        [DataMember]
        public string Bathrooms { get; set; }
        [DataMember]
        public string Garage { get; set; }
        [DataMember]
        public string HomeStyle { get; set; }

    }
}
