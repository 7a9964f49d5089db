/*
 * Holds a building trade's id, name, code, description and code name as a flat data contract,
 * which BuildingGroup embeds.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BuildingTrade
    {
        [System.Runtime.Serialization.DataMember]
        public int Id { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Name { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Code { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Description { get; set; }
        /// <summary>
        /// As with BuildingGroup.CodeName, this is stored on its own and not computed from Code and
        /// Name.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CodeName { get; set; }
    }
}
