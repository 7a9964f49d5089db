/*
 * Flat report row for one option: id, name, code, sales and final sales descriptions, notes,
 * selections text and an int quantity.
 */
namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class POReportOptionSelectionModel
    {
        public int Id { get; set; }

        public string OptionName { get; set; }

        public string OptionCode { get; set; }

        public string OptionSalesDescription { get; set; }

        public string OptionNotes { get; set; }

        public string OptionSelections { get; set; }

        public string OptionFinalSalesDescription { get; set; }

        public int OptionQty { get; set; }
    }
}
