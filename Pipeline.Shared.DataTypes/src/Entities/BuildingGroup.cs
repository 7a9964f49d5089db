/*
 * Holds a building group's id, name, code, code name and description, with its BuildingTrade
 * nested as a full object rather than an id.
 */
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{    
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class BuildingGroup
    {
        [System.Runtime.Serialization.DataMember]
        public int Id { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Name { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Code { get; set; }

        /// <summary>
        /// CodeName is a separate string from Code and Name, and nothing here derives it from them,
        /// so it must be set explicitly.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CodeName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public BuildingTrade BuildingTrade { get; set; }
        [System.Runtime.Serialization.DataMember]
        public string Description { get; set; }
        
    }
}
