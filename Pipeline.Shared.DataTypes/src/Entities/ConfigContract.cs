/*
 * Serializable config file record: its id, file name, creation time, the user who added it, the
 * Contract entries it holds and a community phase.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Pipeline.Shared.DataTypes.Entities.MiscEntities;
using Pipeline.Shared.DataTypes.Entities.SalesEntities;


namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]

    public class ConfigContract
    {
        [DataMember]
        public int Id { get; set; }   // Id = ConfigFiles_Id

        [DataMember]
        public string FileName { get; set; }

        [DataMember]
        public DateTime DateCreated { get; set; }

        [DataMember]
        public string UserNameAdded { get; set; }

        [DataMember]
        public List<Contract> Contracts { get; set; }

        /// <summary>
        /// The DataMember sets no Name, so the element is written with the lower-case name
        /// communityPhase.
        /// </summary>
        [DataMember]
        public CommunityPhase communityPhase { get; set; }
    }
}
