/*
 * Links a community phase to a lot by embedding both objects; the lowercase property names
 * communityPhase and lot are also the serialized element names.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class CommunityPhaseToLot
    {
        [System.Runtime.Serialization.DataMember]
        public CommunityPhase communityPhase { get; set; }

        [System.Runtime.Serialization.DataMember]
        public Lot lot { get; set; }
    }
}
