/*
 * Holds the choices for copying a house: the source house id, new house and plan numbers,
 * sales-price and sales-option flags, paired assigned and not-assigned lists of elevations,
 * options, communities and sales options, and a list of quantity rows. All ids and costs are
 * strings, so callers must parse them before numeric use. The only behavior is in the
 * constructors, which start every list empty and the three sales-option relation strings empty.
 */
using System.Collections.Generic;

namespace Pipeline.Shared.DataTypes.Entities.HouseEntities.Copy
{
    public class HouseCopyAdvanceModel
    {
        public HouseCopyAdvanceModel()
        {
            // All nine list properties are created here so code can add to them at once; public
            // setters still allow any list to be replaced with null.
            HouseCopyElevations = new List<HouseCopyElevation>();
            HouseCopyElevationsNotAssigned = new List<HouseCopyElevation>();

            HouseCopyOptions = new List<HouseCopyOption>();
            HouseCopyOptionsNotAssigned = new List<HouseCopyOption>();

            HouseCopyCommunitys = new List<HouseCopyCommunity>();
            HouseCopyCommunitysNotAssigned = new List<HouseCopyCommunity>();

            HouseCopyQuantities = new List<HouseCopyQuantity>();

            HouseCopySalesOptions = new List<HouseCopySalesOption>();
            HouseCopySalesOptionsNotAssigned = new List<HouseCopySalesOption>();
        }

        public string House_Id { get; set; }
        public string HouseNumber { get; set; }
        public string PlanNumber { get; set; }

        public bool IsCopySalesPricesElevations { get; set; }
        public List<HouseCopyElevation> HouseCopyElevations { get; set; }
        public List<HouseCopyElevation> HouseCopyElevationsNotAssigned { get; set; }

        public bool IsCopySalesPricesHouses { get; set; }
        public List<HouseCopyOption> HouseCopyOptions { get; set; }
        public List<HouseCopyOption> HouseCopyOptionsNotAssigned { get; set; }

        public List<HouseCopyCommunity> HouseCopyCommunitys { get; set; }
        public List<HouseCopyCommunity> HouseCopyCommunitysNotAssigned { get; set; }

        public List<HouseCopyQuantity> HouseCopyQuantities { get; set; }

        public bool IsCopySalesOptionsHousesAll { get; set; }
        public bool IsCopySalesOptionsHousesConflicting { get; set; }
        public bool IsCopySalesOptionsHousesDependent { get; set; }
        public bool IsCopySalesOptionsHousesIncluded { get; set; }

        public List<HouseCopySalesOption> HouseCopySalesOptions { get; set; }
        public List<HouseCopySalesOption> HouseCopySalesOptionsNotAssigned { get; set; }

    }

    public class HouseCopySalesOption
    {
        public HouseCopySalesOption()
        {
            // Starting these at empty rather than null lets callers append to them or test their
            // length without a null check.
            ConflictingOptions = "";
            DependentOptions = "";
            IncludedOptions = "";
        }

        public string Options_Id { get; set; }
        public string ConflictingOptions { get; set; }
        public string DependentOptions { get; set; }
        public string IncludedOptions { get; set; }
    }

    public class HouseCopyQuantity
    {
        public string ProductsToHouses_Id { get; set; }
    }

    public class HouseCopyCommunity
    {
        public string Communities_Id { get; set; }
    }

    public class HouseCopyOption
    {
        public string Options_Id { get; set; }
        public string Options_Cost { get; set; }
    }

    public class HouseCopyElevation
    {
        /// <summary>
        /// Same shape as HouseCopyOption but a separate type, so a list of one cannot be assigned
        /// to a list of the other.
        /// </summary>
        public string Options_Id { get; set; }
        public string Options_Cost { get; set; }
    }
}
