/*
 * Presents a StructuralOption for sale with a story, sort order, cost and default-elevation flag.
 * The conflicting, included and dependent options are kept as strings.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SalesHouseOption
    {
        private StructuralOption _StructuralOption;
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public StructuralOption StructuralOption{ get { return _StructuralOption; } set { _StructuralOption = value; } }
        [DataMember]
        public string SalesDescription
        {
            // Reads through to the wrapped option's Salesdescription, or returns null when no
            // option is set.
            get { return _StructuralOption == null ? null : _StructuralOption.Salesdescription; }
            set
            {
                // Setting a description when there is no option first creates an empty option to
                // hold it. The serializer reads members alphabetically, so a StructuralOption
                // element that follows replaces that object.
                if (_StructuralOption == null)
                    _StructuralOption = new StructuralOption();
                _StructuralOption.Salesdescription = value;
            }
        }
        [DataMember]
        public int Story { get; set; }
        [DataMember]
        public string ConflictingOptions { get; set; }
        [DataMember]
        public string IncludedOptions { get; set; }
        [DataMember]
        public string DependentOptions { get; set; }
        [DataMember]
        public bool DefaultElevation { get; set; }
        [DataMember]
        public int SortOrder { get; set; }
        [DataMember]
        public decimal Cost { get; set; }
    }
}
