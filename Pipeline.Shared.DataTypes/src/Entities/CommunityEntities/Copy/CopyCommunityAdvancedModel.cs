/*
 * Holds everything needed to copy one community into a new one: the source community id, the new
 * name and code, coordinates, a Step number, sales-price flags, and lists of item records with
 * matching integer id selections. No method reads or changes these values. The only logic is the
 * constructor, which starts every list empty and both coordinates at -1. The three small classes
 * below are item types for the option lists, and the Temp variant adds a ClientID string.
 */
using System.Collections.Generic;

namespace Pipeline.Shared.DataTypes.Entities.CommunityEntities.Copy
{
    public class CommunityCopyAdvancedModel
    {
        public CommunityCopyAdvancedModel()
        {

            // All fifteen list properties are created here, so a fresh model can be filled with
            // Add calls without null checks; the setters are public, so a caller can still replace
            // any list with null.
            CopyHouses = new List<CopyHouses>();
            SelectedHouses = new List<int>();
            CopyCommunityOptions = new List<CopyCommunityOptions>();
            SelectedCommunityOptions = new List<int>();
            SelectedCommunityHouseOptions = new List<int>();
            CopyHouseOptions = new List<CopyHouseOptions>();
            CopyResources = new List<CopyResources>();
            CopyVendors = new List<CopyVendors>();
            SelectedVendors = new List<int>();
            CopySalesContractDocuments = new List<CopySalesContractDocuments>();
            CopyHouseInCommunityBidCosts = new List<CopyHouseInCommunityBidCosts>();
            CopyCommunityOptionBidCosts = new List<CopyCommunityOptionBidCosts>();
            CopyHouseInCommunityBidCostsTemp = new List<CopyHouseInCommunityBidCostsTemp>();
            CopyCommunityOptionBidCostsTemp = new List<CopyCommunityOptionBidCostsTemp>();
            CopyVendorAssignments = new List<CopyVendorAssignments>();

            // Coordinates start at -1 instead of decimal's default of 0, so a model whose
            // coordinates are never set carries -1 in both.
            CommunityGLat = -1;
            CommunityGLng = -1;
        }

        public int OldCommunityID { get; set; }
        public int Step { get; set; }
        public string NewCommunityName { get; set; }
        public string NewCommunityCode { get; set; }
        public decimal CommunityGLat { get; set; }
        public decimal CommunityGLng { get; set; }

        public List<CopyHouses> CopyHouses { get; set; }
        public List<int> SelectedHouses { get; set; }

        public List<CopyCommunityOptions> CopyCommunityOptions { get; set; }
        public List<int> SelectedCommunityOptions { get; set; }
        public bool IncludeOptionSalesPrices { get; set; }
        public bool IncludeConditionalOptionSalesPrices { get; set; }

        public bool IncludeHouseOptionSalesPrices { get; set; }

        public List<int> SelectedCommunityHouseOptions { get; set; }
        public List<CopyHouseOptions> CopyHouseOptions { get; set; }
        public List<CopyResources> CopyResources { get; set; }

        public List<CopyVendors> CopyVendors { get; set; }
        public List<int> SelectedVendors { get; set; }

        public List<CopySalesContractDocuments> CopySalesContractDocuments { get; set; }
        public List<CopyHouseInCommunityBidCosts> CopyHouseInCommunityBidCosts { get; set; }
        public List<CopyCommunityOptionBidCosts> CopyCommunityOptionBidCosts { get; set; }
        public List<CopyHouseInCommunityBidCostsTemp> CopyHouseInCommunityBidCostsTemp { get; set; }
        public List<CopyCommunityOptionBidCostsTemp> CopyCommunityOptionBidCostsTemp { get; set; }
        public List<CopyVendorAssignments> CopyVendorAssignments { get; set; }

    }

    public class CopyCommunityOptions {
        public int Options_Id { get; set; }
        public bool AssignOption { get; set; }
    }

    public class CopyCommunityOptionBidCosts {
        public int Options_Id { get; set; }
        public int VendorsToBuildingPhases_Id { get; set; }
    }

    /// <summary>
    /// Holds the same Options_Id and VendorsToBuildingPhases_Id pair as CopyCommunityOptionBidCosts
    /// plus a ClientID string; the two types share no base class, so values must be copied field by
    /// field.
    /// </summary>
    public class CopyCommunityOptionBidCostsTemp {
        public int Options_Id { get; set; }
        public int VendorsToBuildingPhases_Id { get; set; }
        public string ClientID { get; set; }
    }

}
