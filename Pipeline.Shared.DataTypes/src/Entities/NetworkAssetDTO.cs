/*
 * Describes one placed asset by its source, size, position, angle, flips, scale, floor and foot
 * dimensions.
 */
using System.Data.SqlTypes;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class NetworkAssetDTO
    {
        [DataMember]
        public string Source { get; set; }
        [DataMember]
        public decimal Height { get; set; }
        [DataMember]
        public decimal Width { get; set; }
        /// <summary>
        /// Object_Name, Specification and Collection exist here but not on NotebookAsset, which
        /// holds a full Asset instead.
        /// </summary>
        [DataMember]
        public string Object_Name { get; set; }
        [DataMember]
        public decimal Left { get; set; }
        [DataMember]
        public decimal Top { get; set; }
        [DataMember]
        public string Specification { get; set; }
        [DataMember]
        public string Collection { get; set; }
        /// <summary>
        /// Element names follow property names exactly, so User_Nickname here and User_NickName on
        /// NotebookAsset serialize as different elements.
        /// </summary>
        [DataMember]
        public string User_Nickname { get; set; }
        /// <summary>
        /// Angle is an int here but a decimal on NotebookAsset.
        /// </summary>
        [DataMember]
        public int Angle { get; set; }
        [DataMember]
        public bool FlipX { get; set; }
        [DataMember]
        public bool FlipY { get; set; }
        [DataMember]
        public decimal ScaleX { get; set; }
        [DataMember]
        public decimal ScaleY { get; set; }
        [DataMember]
        public int Floor { get; set; }
        [DataMember]
        public decimal Foot_Width { get; set; }
        [DataMember]
        public decimal Foot_Height { get; set; }
    }
}
