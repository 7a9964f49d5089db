/*
 * Declares the EventType categories used by the Event attributes across these contracts, together
 * with the contract for notebook creation and deletion.
 */
using Pipeline.Shared.DataTypes.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Pipeline.Shared.DataTypes.Events
{
    /// <summary>
    /// No member has an explicit value, so they number from zero in order (House 0, Division 19,
    /// PurchaseOrder 22). Inserting a member shifts every later number; appending one does not.
    /// </summary>
    public enum EventType {
        House,
        Option,
        Community,
        SpecHome,
        Member,
        Notebook,
        Job,
        Product,
        BuildPro,
        BuildingTrade,
        BuildingGroup,
        OptionGroup,
        OptionRoom,
        Series,
        Vendor,
        TaxGroup,
        BuildingPhase,
        Manufacturer,
        Use,
        Division,
        OptionSelections,
        CustomOption,
        PurchaseOrder
    }

    [ServiceContract]
    public interface INotebookEvent
    {
        [OperationContract]
        [Event(EventType = EventType.Option, EventName = "NotebookCreated")]
        [WebInvoke(UriTemplate = "NotebookCreated", Method = "POST")]
        void NotebookCreated(Notebook entity);

        [OperationContract]
        [Event(EventType = EventType.Option, EventName = "NotebookDeleted")]
        [WebInvoke(UriTemplate = "NotebookDeleted", Method = "POST")]
        void NotebookDeleted(Notebook entity);
    }
}
