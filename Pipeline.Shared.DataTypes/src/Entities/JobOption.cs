/*
 * A flat view of an option chosen for a job. Instead of nested objects it repeats job, option and
 * option-group values as members prefixed Jobs_, Options_ and OptionGroups_.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class JobOption
    {
        [DataMember]
        public int Jobs_Id { get; set; }
        [DataMember]
        public string Job_Configuration_Number { get; set; }
        [DataMember]
        public int Options_Id { get; set; }
        /// <summary>
        /// Quantity is a decimal here while JobConfigOption uses an int, so only this shape can
        /// hold fractional quantities.
        /// </summary>
        [DataMember]
        public decimal Quantity { get; set; }
        [DataMember]
        public string Options_Number { get; set; }
        [DataMember]
        public string Options_Name { get; set; }
        [DataMember]
        public string Options_Description { get; set; }
        [DataMember]
        public string Options_Multiplier { get; set; }
        [DataMember]
        public string Options_Elevation { get; set; }
        [DataMember]
        public bool Options_IsGlobal { get; set; }
        [DataMember]
        public bool Options_Combined { get; set; }
        [DataMember]
        public int OptionGroups_Id { get; set; }
        [DataMember]
        public int OptionGroups_Name { get; set; }
        [DataMember]
        public int OptionGroups_ParentId { get; set; }
        /// <summary>
        /// The count is carried with the record; nothing in this class derives it.
        /// </summary>
        [DataMember]
        public int ChildrenCount { get; set; }
    }
}
