/*
 * Pairs a cost category id held as int with a cost type id held as byte.
 */
namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class CostCategoryToCostTypeInput
    {
        public int CostCategories_Id { get; set; }

        public byte CostTypes_Id { get; set; }
    }
}
