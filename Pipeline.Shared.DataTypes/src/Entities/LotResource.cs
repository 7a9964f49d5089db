/*
 * Flat row for one resource attached to a lot: its id, title, source string, type id and type
 * name, the lot id and a Guid file key. Unlike CommunityResource, it refers to its owner by id
 * only.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class LotResource
    {
        [DataMember]
        public int LotResources_Id { get; set; }
        [DataMember]
        public int LotResourceTypes_Id { get; set; }
        [DataMember]
        public string LotResources_Title { get; set; }
        [DataMember]
        public string LotResources_Src { get; set; }
        [DataMember]
        public int Lots_Id { get; set; }
        [DataMember]
        public string LotResourceTypes_Name { get; set; }
        [DataMember]
        public Guid File_Id { get; set; }
    }
}
