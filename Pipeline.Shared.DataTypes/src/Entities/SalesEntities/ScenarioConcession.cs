/*
 * One concession recorded on a scenario: its id, the scenario id, a title, a description, a Price,
 * the creation time, the sales user name and a Number integer. Price is decimal, so amounts keep
 * exact base-10 fractions.
 */
using System;
using System.Runtime.Serialization;


namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class ScenarioConcession
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public string Title { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public decimal Price { get; set; }

        [DataMember]
        public DateTime CreationDate { get; set; }

        [DataMember]
        public string SalesUsername { get; set; }

        [DataMember]
        public int Number { get; set; }
    }
}
