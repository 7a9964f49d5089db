/*
 * Declares a WCF REST contract for maintaining product reference data: building phase types,
 * product unit types, manufacturers, styles, categories, building phases, products and uses. Every
 * operation is an HTTP GET. Adds, updates and deletes carry each field as a URI path segment and
 * return a bool, while the Get operations return whole lists. Path variables bind only to strings,
 * so ids, percentages, flags and costs arrive as text for the implementing service to parse.
 * Records refer to each other through id segments, such as ManufacturersId on styles,
 * ParentPhaseId on building phases and ProductUnitsId on products.
 */
#region Using and name spaces

using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

#endregion

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// No operation here takes a request body. Any value containing a slash, question mark or
    /// similar character must therefore be percent-encoded by the caller to fit in its segment, and
    /// every segment must be present for the template to match.
    /// </summary>
    [ServiceContract]
    public interface IProductResource
    {

        #region Building Phase Type

        /// <summary>
        /// Takes only a name; the id appears first in DeleteBuildingPhaseType.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddBuildingPhaseType/{Name}")]
        bool AddBuildingPhaseType(string Name);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteBuildingPhaseType/{BuildingPhaseTypesId}")]
        bool DeleteBuildingPhaseType(string BuildingPhaseTypesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetAllBuildingPhaseTypes")]
        List<BuildingPhaseType> GetAllBuildingPhaseTypes();

        #endregion Building Phase Type

        #region Product Unit Type

        /// <summary>
        /// The matching getter, GetProductUnitTypes, returns ProductUnit entities.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddProductUnitType/{Name}/{Abbreviation}")]
        bool AddProductUnitType(string Name, string Abbreviation);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteProductUnitType/{ProductUnitTypesId}")]
        bool DeleteProductUnitType(string ProductUnitTypesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetProductUnitTypes")]
        List<ProductUnit> GetProductUnitTypes();

        #endregion Product Unit Type

        #region Manufacturer

        /// <summary>
        /// URL occupies a single path segment, so a web address passed here must be percent-encoded
        /// to fit within it.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddManufacturer/{Name}/{Description}/{URL}")]
        bool AddManufacturer(string Name, string Description, string URL);

        /// <summary>
        /// The id comes first, followed by the same segments as AddManufacturer.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateManufacturer/{ManufacturersId}/{Name}/{Description}/{URL}")]
        bool UpdateManufacturer(string ManufacturersId, string Name, string Description, string URL);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteManufacturer/{ManufacturersId}")]
        bool DeleteManufacturer(string ManufacturersId);

        [OperationContract]
        [WebGet(UriTemplate = "GetManufacturers")]
        List<Manufacturer> GetManufacturers();

        #endregion Manufacturer

        #region Style

        /// <summary>
        /// ManufacturersId links the style to a manufacturer by id and is passed as text.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddStyle/{Name}/{Description}/{URL}/{ManufacturersId}")]
        bool AddStyle(string Name, string Description, string URL, string ManufacturersId);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateStyle/{StylesId}/{Name}/{Description}/{URL}/{ManufacturersId}")]
        bool UpdateStyle(string StylesId, string Name, string Description, string URL, string ManufacturersId);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteStyle/{StylesId}")]
        bool DeleteStyle(string StylesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetStyles")]
        List<Style> GetStyles();

        #endregion Style

        #region Category

        /// <summary>
        /// ParentCategoriesId links a category to another category by id. A path segment cannot be
        /// left out, so every add must supply some value for it.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddCategory/{Name}/{ParentCategoriesId}")]
        bool AddCategory(string Name, string ParentCategoriesId);

        [OperationContract]
        [WebGet(UriTemplate = "UpdateCategory/{CategoriesId}/{Name}/{ParentCategoriesId}")]
        bool UpdateCategory(string CategoriesId, string Name, string ParentCategoriesId);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteCategory/{CategoriesId}")]
        bool DeleteCategory(string CategoriesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetCategories")]
        List<ProductCategory> GetCategories();

        #endregion Category

        #region Building Phase

        /// <summary>
        /// Takes eight segments in this order. PercentBilled and Taxable arrive as text;
        /// ParentPhaseId refers to another building phase, and BuildingPhaseTypesId to a building
        /// phase type.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddBuildingPhase/{Name}/{Abbreviation}/{Code}/{Description}/{ParentPhaseId}/{PercentBilled}/{BuildingPhaseTypesId}/{Taxable}")]
        bool AddBuildingPhase(string Name, string Abbreviation, string Code, string Description, string ParentPhaseId, string PercentBilled, string BuildingPhaseTypesId, string Taxable);

        /// <summary>
        /// Takes the same segments as AddBuildingPhase, preceded by the id of the phase to change.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateBuildingPhase/{BuildingPhasesId}/{Name}/{Abbreviation}/{Code}/{Description}/{ParentPhaseId}/{PercentBilled}/{BuildingPhaseTypesId}/{Taxable}")]
        bool UpdateBuildingPhase(string BuildingPhasesId, string Name, string Abbreviation, string Code, string Description, string ParentPhaseId, string PercentBilled, string BuildingPhaseTypesId, string Taxable);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteBuildingPhase/{BuildingPhasesId}")]
        bool DeleteBuildingPhase(string BuildingPhasesId);

        [OperationContract]
        [WebGet(UriTemplate = "GetBuildingPhases")]
        List<BuildingPhase> GetBuildingPhases();

        #endregion Building Phase

        #region Products

        /// <summary>
        /// Accuracy, Rounding, Waste, SupToBid and ProjectedCost are all sent as text.
        /// ProductUnitsId links the product to a unit by id.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddProduct/{Name}/{Description}/{Notes}/{ProductUnitsId}/{Accuracy}/{Rounding}/{Waste}/{SupToBid}/{ProjectedCost}")]
        bool AddProduct(string Name, string Description, string Notes, string ProductUnitsId, string Accuracy, string Rounding, string Waste, string SupToBid, string ProjectedCost);

        /// <summary>
        /// The id comes first, followed by the same nine segments as AddProduct.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateProduct/{ProductsId}/{Name}/{Description}/{Notes}/{ProductUnitsId}/{Accuracy}/{Rounding}/{Waste}/{SupToBid}/{ProjectedCost}")]
        bool UpdateProduct(string ProductsId, string Name, string Description, string Notes, string ProductUnitsId, string Accuracy, string Rounding, string Waste, string SupToBid, string ProjectedCost);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteProduct/{ProductsId}")]
        bool DeleteProduct(string ProductsId);

        [OperationContract]
        [WebGet(UriTemplate = "GetProducts")]
        List<Product> GetProducts();

        /// <summary>
        /// Returns ProductAndBuildingPhase rows; GetProductsAndStyles below does the same with
        /// ProductAndStyle rows.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetProductsAndBuildingPhases")]
        List<ProductAndBuildingPhase> GetProductsAndBuildingPhases();

        [OperationContract]
        [WebGet(UriTemplate = "GetProductsAndStyles")]
        List<ProductAndStyle> GetProductsAndStyles();

        #endregion Products

        #region Use

        /// <summary>
        /// SortOrder is a path segment here too, so it arrives as text.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "AddUse/{Name}/{Description}/{SortOrder}")]
        bool AddUse(string Name, string Description, string SortOrder);

        /// <summary>
        /// UseId selects the record, and the other three segments match AddUse.
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "UpdateUse/{UseId}/{Name}/{Description}/{SortOrder}")]
        bool UpdateUse(string UseId, string Name, string Description, string SortOrder);

        [OperationContract]
        [WebGet(UriTemplate = "DeleteUse/{UseId}")]
        bool DeleteUse(string UseId);

        [OperationContract]
        [WebGet(UriTemplate = "GetUses")]
        List<ProductUse> GetUses();

        #endregion Use
    }
}
