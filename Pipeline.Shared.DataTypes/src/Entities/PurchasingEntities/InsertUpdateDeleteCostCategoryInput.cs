/*
 * Input for a cost category write; the nullable Int16 id can be left null.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class InsertUpdateDeleteCostCategoryInput
    {
        public System.Int16? CostCategories_Id { get; set; }

        public string CostCategories_Name { get; set; }

        public string CostCategories_Description { get; set; }
    }
}
