/*
 * Same shape as the cost category input: a nullable Int16 id, a name and a description.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class InsertUpdateDeleteCostCodesInput
    {
        public System.Int16? CostCodes_Id { get; set; }

        public string CostCodes_Name { get; set; }

        public string CostCodes_Description { get; set; }
    }
}
