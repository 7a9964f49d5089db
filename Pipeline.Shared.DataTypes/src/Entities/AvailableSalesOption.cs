using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// Available option as shown to a sale, with rule fields kept as text.
    /// </summary>
    [DataContract(Namespace = "")]
    public class AvailableSalesOption
    {
        [DataMember]
        public int OptionId { get; set; }

        [DataMember]
        public decimal OptionPrice { get; set; }

        // Conflicting Options
        [DataMember]
        public string ConflictingOptions { get; set; }       // Options that cannot list this option as an available option.  If so, system will de-select them.)

        // Default Elevation
        [DataMember]
        public bool DefaultElevation { get; set; }                        // If this option is listed as an available option, the system will select this elevation for the customer.

        // Dependent Options
        [DataMember]
        public string DependentOptions { get; set; }        // Do not show this option as available until below options have been selected.   (Option 2, Option 3, Option 4...)  OptionId.

        /// <summary>
        /// Names for display beside the DependentOptions ids; both lists must stay in the same
        /// order.
        /// </summary>
        [DataMember]
        public string DependentOptionsName { get; set; }        // Do not show this option as available until below options have been selected.   (Option 2, Option 3, Option 4...)

        [DataMember]
        public string IncludedOptions { get; set; }         // All Included Options for that day.  Internal data.   (Option 1, Option 2, Option 3, Option 4...)

        [DataMember]
        public int GroupSortOrder { get; set; }

        /// <summary>
        /// Marks an item from the plus-minus list.
        /// </summary>
        [DataMember]
        public bool IsFlex { get; set; }      // PlusMinus List Item

        [DataMember]
        public bool IsCommunityStandardOption { get; set; }

        [DataMember]
        public bool AllowMultiples { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public bool Elevation { get; set; }

        [DataMember]
        public OptionGroup OptionGroup { get; set; }

        [DataMember]
        public bool IsGlobalOption { get; set; }       //  Show This option for all houses "Global Option".   Is this a global option?

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Number { get; set; }

        [DataMember]
        public List<Selection> OptionSelections { get; set; }

        /// <summary>
        /// HasSelections and AvailableSelectionsCount are kept apart from OptionSelections, so each
        /// can disagree with the list.
        /// </summary>
        [DataMember]
        public bool HasSelections { get; set; }

        [DataMember]
        public int AvailableSelectionsCount { get; set; }

        [DataMember]
        public OptionType OptionType { get; set; }

        [DataMember]
        public string SalesDescription { get; set; }

        [DataMember]
        public OptionCostGroup OptionCostGroup { get; set; }

        /// <summary>
        /// Story is an int with no range check.
        /// </summary>
        [DataMember]
        public int Story { get; set; }

        [DataMember]
        public int SortOrder { get; set; }

        [DataMember]
        public OptionRoom OptionRoom { get; set; }

        [DataMember]
        public bool CutoffPhaseLocked { get; set; }      // If this option has already been ordered, the customer cannot edit the options once the phase cutoff has occurred.

        /// <summary>
        /// Condition-specific prices; OptionPrice is the base when no condition applies.
        /// </summary>
        [DataMember]
        public List<OptionConditionPrice> OptionConditionPrices { get; set; }

    }
}
