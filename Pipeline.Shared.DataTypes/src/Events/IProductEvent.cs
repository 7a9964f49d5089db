/*
 * WCF contract that gathers the product catalogue events: product units, manufacturers, styles,
 * categories, building phases, products and uses. Each family has a create-or-add, a delete and an
 * update operation, and each operation posts its entity to a route that matches its event name.
 * Manufacturer, BuildingPhase and Use events have categories of their own. ProductUnit, Style,
 * ProductCategory and Product events all share EventType.Product, so for those the event name
 * alone tells the entity apart.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface IProductEvent
    {
        /// <summary>
        /// The ProductUnit events use the verb Added rather than Created. Subscribers matching on
        /// the name must use "ProductUnitAdded", and the route follows the same spelling.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductUnitAdded")]
        [WebInvoke(UriTemplate = "ProductUnitAdded", Method = "POST")]
        void ProductUnitAdded(ProductUnit entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductUnitDeleted")]
        [WebInvoke(UriTemplate = "ProductUnitDeleted", Method = "POST")]
        void ProductUnitDeleted(ProductUnit entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductUnitUpdated")]
        [WebInvoke(UriTemplate = "ProductUnitUpdated", Method = "POST")]
        void ProductUnitUpdated(ProductUnit entity);


        /// <summary>
        /// The Manufacturer events are tagged with their own EventType, not Product, so they are
        /// grouped separately even though they are declared in this contract.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Manufacturer, EventName = "ManufacturerCreated")]
        [WebInvoke(UriTemplate = "ManufacturerCreated", Method = "POST")]
        void ManufacturerCreated(Manufacturer entity);

        [OperationContract]
        [Event(EventType = EventType.Manufacturer, EventName = "ManufacturerDeleted")]
        [WebInvoke(UriTemplate = "ManufacturerDeleted", Method = "POST")]
        void ManufacturerDeleted(Manufacturer entity);

        [OperationContract]
        [Event(EventType = EventType.Manufacturer, EventName = "ManufacturerUpdated")]
        [WebInvoke(UriTemplate = "ManufacturerUpdated", Method = "POST")]
        void ManufacturerUpdated(Manufacturer entity);


        /// <summary>
        /// The Style events are tagged EventType.Product and use the verb Added, so they fall in
        /// the same category as product units and categories.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "StyleAdded")]
        [WebInvoke(UriTemplate = "StyleAdded", Method = "POST")]
        void StyleAdded(Style entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "StyleDeleted")]
        [WebInvoke(UriTemplate = "StyleDeleted", Method = "POST")]
        void StyleDeleted(Style entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "StyleUpdated")]
        [WebInvoke(UriTemplate = "StyleUpdated", Method = "POST")]
        void StyleUpdated(Style entity);


        /// <summary>
        /// The ProductCategory events also use EventType.Product. Their names begin with Category
        /// rather than ProductCategory, and that shorter name is also the route.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "CategoryAdded")]
        [WebInvoke(UriTemplate = "CategoryAdded", Method = "POST")]
        void CategoryAdded(ProductCategory entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "CategoryDeleted")]
        [WebInvoke(UriTemplate = "CategoryDeleted", Method = "POST")]
        void CategoryDeleted(ProductCategory entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "CategoryUpdated")]
        [WebInvoke(UriTemplate = "CategoryUpdated", Method = "POST")]
        void CategoryUpdated(ProductCategory entity);


        /// <summary>
        /// The BuildingPhase events carry their own EventType, which keeps them apart from the
        /// Product category despite sitting in this contract.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.BuildingPhase, EventName = "BuildingPhaseCreated")]
        [WebInvoke(UriTemplate = "BuildingPhaseCreated", Method = "POST")]
        void BuildingPhaseCreated(BuildingPhase entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingPhase, EventName = "BuildingPhaseDeleted")]
        [WebInvoke(UriTemplate = "BuildingPhaseDeleted", Method = "POST")]
        void BuildingPhaseDeleted(BuildingPhase entity);

        [OperationContract]
        [Event(EventType = EventType.BuildingPhase, EventName = "BuildingPhaseUpdated")]
        [WebInvoke(UriTemplate = "BuildingPhaseUpdated", Method = "POST")]
        void BuildingPhaseUpdated(BuildingPhase entity);


        /// <summary>
        /// These are the events for the Product entity itself. They share EventType.Product with
        /// units, styles and categories, and differ from them only by event name.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductCreated")]
        [WebInvoke(UriTemplate = "ProductCreated", Method = "POST")]
        void ProductCreated(Product entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductDeleted")]
        [WebInvoke(UriTemplate = "ProductDeleted", Method = "POST")]
        void ProductDeleted(Product entity);

        [OperationContract]
        [Event(EventType = EventType.Product, EventName = "ProductUpdated")]
        [WebInvoke(UriTemplate = "ProductUpdated", Method = "POST")]
        void ProductUpdated(Product entity);


        /// <summary>
        /// The ProductUse events are tagged EventType.Use. Their names and routes begin with Use
        /// rather than ProductUse, so the method names and event names match.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Use, EventName = "UseCreated")]
        [WebInvoke(UriTemplate = "UseCreated", Method = "POST")]
        void UseCreated(ProductUse entity);

        [OperationContract]
        [Event(EventType = EventType.Use, EventName = "UseDeleted")]
        [WebInvoke(UriTemplate = "UseDeleted", Method = "POST")]
        void UseDeleted(ProductUse entity);

        [OperationContract]
        [Event(EventType = EventType.Use, EventName = "UseUpdated")]
        [WebInvoke(UriTemplate = "UseUpdated", Method = "POST")]
        void UseUpdated(ProductUse entity);
    }
}
