/*
 * Carries one saved notebook: its id, the owning user's GUID, a name, creation and last-save
 * times, free-text notes, linked Community, House and Lot objects, lists of SalesHouseOption and
 * NotebookAsset entries, and two canvas values.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;


namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class Notebook
    {
        [DataMember] public int Id { get; set; }
        [DataMember] public System.Guid UserId { get; set; }
        [DataMember] public string Name { get; set; }
        [DataMember] public System.DateTime CreateDate { get; set; }
        [DataMember] public System.DateTime LastSaveDate { get; set; }
        [DataMember] public string Notes { get; set; }
        [DataMember] public Community Community { get; set; }
        [DataMember] public House House { get; set; }
        [DataMember] public Lot Lot { get; set; }
        /// <summary>
        /// Options and Assets have no initializer, so both are null on a new instance until they
        /// are assigned or deserialized.
        /// </summary>
        [DataMember] public List<SalesHouseOption> Options { get; set; }
        [DataMember] public List<NotebookAsset> Assets { get; set; }
        [DataMember] public double CanvasScale { get; set; }
        [DataMember] public double CanvasLeft { get; set; }
    }
}
