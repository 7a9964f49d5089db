/*
 * Pairs a short cost code id with a building phase id.
 */
namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class BuildingPhaseToCostCodeInput
    {
        public short CostCodes_Id { get; set; }

        public int BuildingPhases_Id { get; set; }
    }
}
