/*
 * Reply body for the BuildPro Invoke operation, serialized as XML with an empty namespace.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.BuildPro
{
    [DataContract(Namespace = "")]
    public class InvokeResponse
    {
        [DataMember]
        public bool success { get; set; }
    }
}
