/*
 * Places an Asset within the notebook identified by NotebooksId, with the same position, size,
 * rotation, flip, scale and floor values as NetworkAssetDTO.
 */
using System.Runtime.Serialization;
using System.Data.SqlTypes;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class NotebookAsset
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public int NotebooksId { get; set; }
        /// <summary>
        /// Source is a separate string, and nothing here reads it from Asset.
        /// </summary>
        [DataMember]
        public Asset Asset { get; set; }
        [DataMember]
        public string Source { get; set; }
        [DataMember]
        public decimal Height { get; set; }
        [DataMember]
        public decimal Width { get; set; }
        [DataMember]
        public decimal Left { get; set; }
        [DataMember]
        public decimal Top { get; set; }
        [DataMember]
        public string User_NickName { get; set; }
        /// <summary>
        /// Angle is a decimal here, so fractional rotations survive, unlike the int Angle on
        /// NetworkAssetDTO.
        /// </summary>
        [DataMember]
        public decimal Angle { get; set; }
        [DataMember]
        public bool FlipX { get; set; }
        [DataMember]
        public bool FlipY { get; set; }
        [DataMember]
        public decimal ScaleX { get; set; }
        [DataMember]
        public decimal ScaleY { get; set; }
        /// <summary>
        /// No range is enforced on Floor.
        /// </summary>
        [DataMember]
        public int Floor { get; set; }
        [DataMember]
        public decimal Foot_Height { get; set; }
        [DataMember]
        public decimal Foot_Width { get; set; }
    }
}
