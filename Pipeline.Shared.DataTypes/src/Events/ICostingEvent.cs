/*
 * WCF contract that groups two costing entities, Vendor and TaxGroup, each with created, updated
 * and deleted events. Every operation is a POST to a route named after its event, and each carries
 * the entity as its body.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    [ServiceContract]
    public interface ICostingEvent
    {
        /// <summary>
        /// The Vendor operations are tagged EventType.Vendor, which keeps them apart from the
        /// TaxGroup operations declared further down.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.Vendor, EventName = "VendorCreated")]
        [WebInvoke(UriTemplate = "VendorCreated", Method = "POST")]
        void VendorCreated(Vendor entity);

        [OperationContract]
        [Event(EventType = EventType.Vendor, EventName = "VendorUpdated")]
        [WebInvoke(UriTemplate = "VendorUpdated", Method = "POST")]
        void VendorUpdated(Vendor entity);

        [OperationContract]
        [Event(EventType = EventType.Vendor, EventName = "VendorDeleted")]
        [WebInvoke(UriTemplate = "VendorDeleted", Method = "POST")]
        void VendorDeleted(Vendor entity);


        /// <summary>
        /// The TaxGroup events have their own EventType although they share this contract with the
        /// Vendor ones, so each keeps its own category.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.TaxGroup, EventName = "TaxGroupCreated")]
        [WebInvoke(UriTemplate = "TaxGroupCreated", Method = "POST")]
        void TaxGroupCreated(TaxGroup entity);

        [OperationContract]
        [Event(EventType = EventType.TaxGroup, EventName = "TaxGroupUpdated")]
        [WebInvoke(UriTemplate = "TaxGroupUpdated", Method = "POST")]
        void TaxGroupUpdated(TaxGroup entity);

        [OperationContract]
        [Event(EventType = EventType.TaxGroup, EventName = "TaxGroupDeleted")]
        [WebInvoke(UriTemplate = "TaxGroupDeleted", Method = "POST")]
        void TaxGroupDeleted(TaxGroup entity);
    }
}
