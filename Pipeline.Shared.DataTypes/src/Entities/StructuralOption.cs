/*
 * Defines one structural option: its number, name, descriptions, cost and flags, the group, type
 * and room it belongs to (each given as both id and name), and its selections.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class StructuralOption
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Number { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public string Description { get; set; }
        /// <summary>
        /// SalesHouseOption reads and writes this member through its SalesDescription property.
        /// </summary>
        [DataMember]
        public string Salesdescription { get; set; }
        [DataMember]
        public bool Elevation { get; set; }
        [DataMember]
        public bool AllowMultiples { get; set; }
        [DataMember]
        public bool IsGlobalOption { get; set; }
        [DataMember]
        public decimal Cost { get; set; }
        [DataMember]
        public int GroupId { get; set; }
        [DataMember]
        public string GroupName { get; set; }
        [DataMember]
        public int OptionTypeId { get; set; }
        [DataMember]
        public string OptionTypeName { get; set; }
        [DataMember]
        public int OptionRoomId { get; set; }
        [DataMember]
        public string OptionRoomName { get; set; }
        /// <summary>
        /// This is null on new instances, and after deserialization when no selections element is
        /// sent.
        /// </summary>
        [DataMember]
        public List<Selection> OptionSelections { get; set; }
    }
}
