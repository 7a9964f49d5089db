using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.MiscEntities
{
    /// <summary>
    /// Represents a custom field (and its value) of type Scenario.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ScenarioCustomField
    {
        /// <summary>
        /// Value here sits beside the Value member inside CustomContentField, so the two can
        /// disagree.
        /// </summary>
        [DataMember]
        public CustomContentField CustomContentField { get; set; }

        [DataMember]
        public String Value { get; set; }
    }
}
