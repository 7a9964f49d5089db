/*
 * Pairs one Product with one Style as two nested serializable objects.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class ProductAndStyle
    {
        [DataMember]
        public Product Product { get; set; }

        [DataMember]
        public Style Style { get; set; }
    }
}
