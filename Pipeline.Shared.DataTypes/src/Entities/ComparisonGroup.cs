/*
 * Describes an import comparison group and its option rows. The group's ids are strings, while
 * each ComparisonGroupOption has an int Id, so matching Options_Id against an option's Id needs a
 * conversion between text and int. All members are always written, including a null Options list.
 */
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class ComparisonGroup
    {
        [System.Runtime.Serialization.DataMember]
        public string ImportComparisonGroups_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ImportComparisonGroups_CompareTo { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ImportComparisonGroups_Condition { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Options_Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Houses_Id { get; set; }

        /// <summary>
        /// Each row carries its own Condition, separate from ImportComparisonGroups_Condition on
        /// the group.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public List<ComparisonGroupOption> Options{get; set;}
    }

    [System.Runtime.Serialization.DataContract(Namespace = "")]
    public class ComparisonGroupOption
    {
        [System.Runtime.Serialization.DataMember]
        public int Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Code { get; set; }
        
        [System.Runtime.Serialization.DataMember]
        public string Condition { get; set; }

        /// <summary>
        /// Group is text, not a link to a ComparisonGroup object.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string Group { get; set; }
    }
}
