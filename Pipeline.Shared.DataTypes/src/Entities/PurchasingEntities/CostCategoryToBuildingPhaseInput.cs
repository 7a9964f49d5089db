/*
 * Pairs a short cost category id with a building phase id.
 */
namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class CostCategoryToBuildingPhaseInput
    {
        public short CostCategories_Id { get; set; }

        public int BuildingPhases_Id { get; set; }
    }
}
