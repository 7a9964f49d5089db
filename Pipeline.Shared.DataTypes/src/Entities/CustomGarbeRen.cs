/*
 * Flat row joining one lot attribute value with its attribute category's name and values, keyed by
 * attribute, lot and category ids.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class CustomGarbeRen
    {
        [DataMember]
        public int LotAttributes_Id { get; set; }

        [DataMember]
        public int Lots_Id { get; set; }

        [DataMember]
        public int LotAttributeCategories_Id { get; set; }

        [DataMember]
        public string LotAttributes_Value { get; set; }

        [DataMember]
        public string LotAttributeCategories_Name { get; set; }

        /// <summary>
        /// The category's values travel as one string, separate from the single
        /// LotAttributes_Value.
        /// </summary>
        [DataMember]
        public string LotAttributeCategories_Values { get; set; }
    }
}
