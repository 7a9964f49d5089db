/*
 * Links one StructuralOption to a JobConfig with a quantity and free-text notes.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class JobConfigOption
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public JobConfig Configuration { get; set; }
        [DataMember]
        public StructuralOption StructuralOption { get; set; }
        [DataMember]
        public int Quantity { get; set; }
        [DataMember]
        public string Notes { get; set; }
        /// <summary>
        /// Cost and Action are plain strings, and this class enforces no parsing or allowed values
        /// on them.
        /// </summary>
        [DataMember]
        public string Cost { get; set; }
        [DataMember]
        public string Action { get; set; }
    }
}
