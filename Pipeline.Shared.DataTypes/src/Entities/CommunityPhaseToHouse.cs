/*
 * Links a community phase to a community-specific house and holds the price for that pairing,
 * embedding both related objects in full.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class CommunityPhaseToHouse
    {
        /// <summary>
        /// The lowercase property names become the serialized element names communityPhase and
        /// communitySpecificHouse.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public CommunityPhase communityPhase { get; set; }

        [System.Runtime.Serialization.DataMember]
        public CommunitySpecificHouse communitySpecificHouse { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal CommunityPhaseToHousePrice { get; set; }
    }
}
