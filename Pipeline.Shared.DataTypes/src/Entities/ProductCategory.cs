/*
 * Category tree node that holds its Parent as a full object, so ancestors nest when serialized.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class ProductCategory
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public ProductCategory Parent { get; set; }
    }
}
