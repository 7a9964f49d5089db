/*
 * Attaches a file to a SpecHome, holding the whole home object with a title, priority, type id,
 * file name, paths and a Guid file id.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SpecResource
    {
        [DataMember]
        public SpecHome SpecHome { get; set; }
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Title { get; set; }
        /// <summary>
        /// No ordering rule for Priority is enforced here.
        /// </summary>
        [DataMember]
        public int Priority { get; set; }
        [DataMember]
        public int TypeId { get; set; }
        [DataMember]
        public string Filename { get; set; }
        [DataMember]
        public string AbsolutePath { get; set; }
        [DataMember]
        public string Directory { get; set; }
        [DataMember]
        public Guid File_Id { get; set; }
    }
}
