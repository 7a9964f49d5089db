/*
 * Same shape as the other cost inputs, but the nullable id is a Byte, which limits it to 0 through
 * 255.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class InsertUpdateDeleteCostTypeInput
    {
        public System.Byte? CostTypes_Id { get; set; }

        public string CostTypes_Name { get; set; }

        public string CostTypes_Description { get; set; }
    }
}
