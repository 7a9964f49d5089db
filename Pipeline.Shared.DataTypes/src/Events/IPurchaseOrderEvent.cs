/*
 * Declares the WCF contract for purchase order notifications as ten POST operations, each taking a
 * PurchaseOrder from the request body and returning nothing. Every operation carries an Event
 * attribute with EventType.PurchaseOrder and an EventName that matches both its method name and
 * its UriTemplate. The same string therefore names the event in the attribute and in the URL path.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Events
{
    /// <summary>
    /// No operation sets IsOneWay, so a caller of these void methods still waits for the HTTP
    /// reply.
    /// </summary>
    [ServiceContract]
    public interface IPurchaseOrderEvent
    {
        /// <summary>
        /// With a single parameter and the default bare body style, the POSTed body is deserialized
        /// straight into entity.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderCreated")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderCreated")]
        void PurchaseOrderCreated(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderSentToScheduling")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderSentToScheduling")]
        void PurchaseOrderSentToScheduling(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderVendorChangePending")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderVendorChangePending")]
        void PurchaseOrderVendorChangePending(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderVendorChangeProcessed")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderVendorChangeProcessed")]
        void PurchaseOrderVendorChangeProcessed(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderIssued")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderIssued")]
        void PurchaseOrderIssued(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderWorkCompleted")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderWorkCompleted")]
        void PurchaseOrderWorkCompleted(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderApproved")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderApproved")]
        void PurchaseOrderApproved(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderSentToAccounting")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderSentToAccounting")]
        void PurchaseOrderSentToAccounting(PurchaseOrder entity);

        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderPaid")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderPaid")]
        void PurchaseOrderPaid(PurchaseOrder entity);

        /// <summary>
        /// A new event here means keeping three strings in step, the EventName, the method name and
        /// the UriTemplate, as the existing ten operations do.
        /// </summary>
        [OperationContract]
        [Event(EventType = EventType.PurchaseOrder, EventName = "PurchaseOrderCancelled")]
        [WebInvoke(Method = "POST", UriTemplate = "PurchaseOrderCancelled")]
        void PurchaseOrderCancelled(PurchaseOrder entity);
    }
}
