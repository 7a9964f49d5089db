/*
 * Defines the data contracts that DataContractSerializer exchanges for sales scenarios, options,
 * lots, communities, houses, products and documents. Because every class carries [DataContract],
 * only members marked [DataMember] are sent. Each is named after its member and, with no Order
 * set, written in alphabetical order, so renaming a member changes the wire format. All classes
 * except EventData set an explicit Namespace; EventData takes the default one derived from its CLR
 * namespace. The types are plain holders, and EventData.GetParameterValue is the only logic.
 * Wrappers such as SalesLot pair an id with the full entity, and Scenario nests ScenarioOption
 * rows that point back through ScenarioId.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel;
using Pipeline.Data.DataTypes;

namespace Pipeline.Shared.DataTypes.Entities
{
    /// <summary>
    /// A buildable option as shown in sales, with its display text, grouping, sort keys, selections
    /// and pricing conditions.
    /// </summary>
    [DataContract(Namespace = "")]
    public class SalesOption
    {
        [DataMember]
        public int OptionId { get; set; }

        /// <summary>
        /// ConflictingOptions, IncludedOptions and DependentOptions are plain strings. Nothing in
        /// this class parses or checks them, so their format is set by the code that fills them.
        /// </summary>
        [DataMember]
        public string ConflictingOptions { get; set; }

        [DataMember]
        public string IncludedOptions { get; set; }

        [DataMember]
        public bool DefaultElevation { get; set; }

        [DataMember]
        public string DependentOptions { get; set; }

        [DataMember]
        public string DependentOptionsName { get; set; }

        [DataMember]
        public int GroupSortOrder { get; set; }

        [DataMember]
        public bool IsFlex { get; set; }

        [DataMember]
        public bool IsCommunityStandardOption { get; set; }

        [DataMember]
        public bool AllowMultiples { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public bool Elevation { get; set; }

        [DataMember]
        public OptionGroup OptionGroup { get; set; }

        [DataMember]
        public bool IsGlobalOption { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Number { get; set; }

        /// <summary>
        /// OptionSelection holds a single Selection, while OptionSelections holds a list of
        /// OptionSelectionFull. Nothing here keeps the two in step.
        /// </summary>
        [DataMember]
        public Selection OptionSelection { get; set; }

        [DataMember]
        public List<OptionSelectionFull> OptionSelections { get; set; }

        [DataMember]
        public OptionType OptionType { get; set; }

        [DataMember]
        public string SalesDescription { get; set; }

        [DataMember]
        public OptionCostGroup OptionCostGroup { get; set; }

        [DataMember]
        public int Story { get; set; }

        [DataMember]
        public int SortOrder { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }

        /// <summary>
        /// With no [DataMember], DataContractSerializer neither writes nor reads OptionRoom. After
        /// a round trip it comes back null, unlike ScenarioOptionFull.OptionRoom, which does
        /// travel.
        /// </summary>
        public OptionRoom OptionRoom { get; set; }

        [DataMember]
        public bool CutoffPhaseLocked { get; set; }

        /// <summary>
        /// Lists that are absent from the payload deserialize as null, not as empty lists, so
        /// callers must check before iterating.
        /// </summary>
        [DataMember]
        public List<OptionConditionPrice> OptionConditionPrices { get; set; }
    }

    /// <summary>
    /// Pairs a lot id with the full Lot. Nothing here checks that LotId matches the nested entity,
    /// and the same holds for SalesCommunity and SalesHouse.
    /// </summary>
    [DataContract(Namespace = "")]
    public class SalesLot
    {
        [DataMember]
        public int LotId { get; set; }

        [DataMember]
        public Lot Lot { get; set; }
    }

    [DataContract(Namespace = "")]
    public class SalesCommunity
    {
        [DataMember]
        public int CommunityId { get; set; }

        [DataMember]
        public Community Community { get; set; }
    }

    [DataContract(Namespace = "")]
    public class SalesHouse
    {
        [DataMember]
        public int HouseId { get; set; }

        [DataMember]
        public House House { get; set; }
    }

    /// <summary>
    /// A custom option as placed in one scenario. It joins the link row's quantity, notes and
    /// prices with the SalesCustomOption it refers to.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ScenarioCustomOptionFull
    {
        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public int CustomOptionId { get; set; }

        [DataMember]
        public int OptionToScenarioId { get; set; }

        /// <summary>
        /// Each price is paired with a DateTime. DateTime is not nullable, so a price that was
        /// never captured, saved or modified shows DateTime.MinValue as its date rather than null.
        /// </summary>
        [DataMember]
        public decimal OptionPriceCaptured { get; set; }

        [DataMember]
        public DateTime OptionPriceCapturedDate { get; set; }

        [DataMember]
        public decimal OptionPriceLive { get; set; }

        [DataMember]
        public int OptionCurrentQuantity { get; set; }

        [DataMember]
        public string OptionCurrentNotes { get; set; }

        [DataMember]
        public SalesCustomOption SalesCustomOptionData { get; set; }

        [DataMember]
        public decimal OptionSavedPrice { get; set; }

        [DataMember]
        public DateTime OptionSavedPriceDate { get; set; }

        [DataMember]
        public decimal OptionModifiedPrice { get; set; }

        [DataMember]
        public DateTime OptionModifiedPriceDate { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }        

    }

    /// <summary>
    /// The same shape as ScenarioCustomOptionFull, but for catalog options. It adds a conditional
    /// option price with its date, and here OptionRoom is a serialized member.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ScenarioOptionFull
    {
        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public int OptionId { get; set; }

        [DataMember]
        public int OptionToScenarioId { get; set; }

        [DataMember]
        public int OptionCurrentQuantity { get; set; }

        [DataMember]
        public decimal OptionPriceCaptured { get; set; }

        [DataMember]
        public DateTime OptionPriceCapturedDate { get; set; }

        [DataMember]
        public decimal OptionPriceLive { get; set; }

        [DataMember]
        public string OptionCurrentNotes { get; set; }

        [DataMember]
        public SalesOption SalesOptionData { get; set; }

        [DataMember]
        public decimal OptionSavedPrice { get; set; }

        [DataMember]
        public DateTime OptionSavedPriceDate { get; set; }

        [DataMember]
        public decimal OptionModifiedPrice { get; set; }

        [DataMember]
        public DateTime OptionModifiedPriceDate { get; set; }

        [DataMember]
        public decimal OptionConditionalOptionPrice { get; set; }

        [DataMember]
        public DateTime OptionConditionalOptionPriceCapturedDate { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }

        [DataMember]
        public OptionRoom OptionRoom { get; set; }
    }

    /// <summary>
    /// One log row for a scenario. The transaction type is carried only as a raw int id, with no
    /// enum or lookup in this class.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ScenarioTransactionLogEntry
    {
        [DataMember]
        public int ScenarioTransactionLogEntryId { get; set; }

        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public int ScenarioTransactionTypeId { get; set; }

        [DataMember]
        public DateTime ScenarioTransactionLogEntryEventDate { get; set; }

        [DataMember]
        public string ScenarioTransactionLogEntryMessage { get; set; }
    }

    /// <summary>
    /// The flat per-scenario option row that Scenario.ScenarioOptions holds. IsCustomOption is a
    /// flag carried beside XOptionId, and OptionTypeId is a raw int rather than the OptionType
    /// object that SalesOption uses.
    /// </summary>
    [DataContract(Namespace = "")]
    public class ScenarioOption
    {
        [DataMember]
        public int XOptionToScenarioId { get; set; }

        [DataMember]
        public int ScenarioId { get; set; }

        [DataMember]
        public int XOptionId { get; set; }

        [DataMember]
        public bool IsCustomOption { get; set; }

        [DataMember]
        public int OptionCurrentQuantity { get; set; }

        [DataMember]
        public string OptionCurrentNotes { get; set; }

        [DataMember]
        public decimal OptionPriceCaptured { get; set; }

        [DataMember]
        public DateTime OptionPriceCapturedDate { get; set; }

        [DataMember]
        public decimal OptionPriceLive { get; set; }

        [DataMember]
        public int SelectionId { get; set; }

        /// <summary>
        /// This list holds OptionSelection items, a different type from the OptionSelectionFull
        /// list on SalesOption, so moving data between the two needs a mapping.
        /// </summary>
        [DataMember]
        public List<OptionSelection> OptionSelections { get; set; }

        [DataMember]
        public decimal OptionSavedPrice { get; set; }

        /// <summary>
        /// OptionSavedDate and OptionModifiedDate here match OptionSavedPriceDate and
        /// OptionModifiedPriceDate on ScenarioOptionFull. Code that copies between the two must map
        /// these names by hand, because the serialized names differ.
        /// </summary>
        [DataMember]
        public DateTime OptionSavedDate { get; set; }

        [DataMember]
        public decimal OptionModifiedPrice { get; set; }

        [DataMember]
        public DateTime OptionModifiedDate { get; set; }

        [DataMember]
        public decimal OptionConditionalOptionPrice { get; set; }

        [DataMember]
        public DateTime OptionConditionalOptionPriceCapturedDate { get; set; }

        [DataMember]
        public bool IsApproved { get; set; }

        [DataMember]
        public int OptionTypeId { get; set; }

        [DataMember]
        public bool OptionCutoffPhaseLocked { get; set; }

        [DataMember]
        public List<OptionConditionPrice> OptionConditionPrices { get; set; }
    }

    /// <summary>
    /// A saved buyer configuration that ties a community, lot, house, job and configuration by int
    /// id. It also holds option rows, price snapshots, concessions, custom fields and contracts.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Scenario
    {
        [DataMember]
        public int ScenarioId { get; set; }

        /// <summary>
        /// UserId and ScenarioApprovedBy are Guids. When unset they are Guid.Empty, not null.
        /// </summary>
        [DataMember]
        public Guid UserId { get; set; }

        [DataMember]
        public int CommunitiesId { get; set; }

        [DataMember]
        public int LotsId { get; set; }

        [DataMember]
        public int HousesId { get; set; }

        [DataMember]
        public int JobsId { get; set; }

        [DataMember]
        public int Reversed { get; set; }

        [DataMember]
        public int ConfigurationsId { get; set; }

        /// <summary>
        /// As a non-nullable int, ScenarioParentId is 0 when no parent is set.
        /// </summary>
        [DataMember]
        public int ScenarioParentId { get; set; }

        [DataMember]
        public short ScenarioNumber { get; set; }

        [DataMember]
        public string ScenarioReferenceNumber { get; set; }

        [DataMember]
        public List<ScenarioOption> ScenarioOptions { get; set; }

        [DataMember]
        public DateTime ScenarioDateCreated { get; set; }

        [DataMember]
        public DateTime ScenarioDateSaved { get; set; }

        [DataMember]
        public DateTime ScenarioDateApproved { get; set; }

        /// <summary>
        /// IsApproved and ScenarioDateApproved are set separately. Nothing here requires the date
        /// to be set when the flag is true.
        /// </summary>
        [DataMember]
        public bool IsApproved { get; set; }

        /// <summary>
        /// The house price has captured, modified and live values. The lot price below has only
        /// captured and live, so there is no modified lot price to carry.
        /// </summary>
        [DataMember]
        public decimal ScenarioHousePriceCaptured { get; set; }

        [DataMember]
        public DateTime ScenarioHousePriceCapturedDate { get; set; }

        [DataMember]
        public decimal ScenarioHousePriceModified { get; set; }

        [DataMember]
        public DateTime ScenarioHousePriceModifiedDate { get; set; }

        [DataMember]
        public decimal ScenarioHousePriceLive { get; set; }

        [DataMember]
        public decimal ScenarioLotPriceCaptured { get; set; }

        [DataMember]
        public DateTime ScenarioLotPriceCapturedDate { get; set; }

        [DataMember]
        public decimal ScenarioLotPriceLive { get; set; }

        [DataMember]
        public short ScenarioCommunityPhaseId { get; set; }

        /// <summary>
        /// These three lists use fully qualified types from the SalesEntities and MiscEntities
        /// namespaces, which are not imported by this file.
        /// </summary>
        [DataMember]
        public List<Pipeline.Shared.DataTypes.Entities.SalesEntities.ScenarioConcession> ScenarioConcessions { get; set; }

        [DataMember]
        public List<Pipeline.Shared.DataTypes.Entities.MiscEntities.ScenarioCustomField> ScenarioCustomFields{ get; set; }
             
        [DataMember]
        public Guid ScenarioApprovedBy { get; set; }

        [DataMember]
        public List<Pipeline.Shared.DataTypes.Entities.SalesEntities.SalesContracts> SalesContracts { get; set; }
    }

    /// <summary>
    /// The cost group an option belongs to, with separate internal and sales names and a sort key.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionCostGroup
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string SalesName { get; set; }

        [DataMember]
        public int SortOrder { get; set; }
    }

    /// <summary>
    /// One selection choice, carrying a selection group and a list of resources.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Selection
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public bool IsCustomizable { get; set; }

        [DataMember]
        public SelectionGroup Group { get; set; }

        [DataMember]
        public List<SelectionResource> Resources { get; set; }
    }

    /// <summary>
    /// A product style that nests its Manufacturer, so a serialized Style carries the full
    /// manufacturer record.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Style
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string Url { get; set; }

        [DataMember]
        public Manufacturer Manufacturer { get; set; }
    }

    [DataContract(Namespace = "")]
    public class Manufacturer
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string Url { get; set; }
    }

    [DataContract(Namespace = "")]
    public class ProductUnit
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Abbreviation { get; set; }
    }

    /// <summary>
    /// Accuracy, RoundingRule and Waste are carried as stored. No rounding or waste math is done in
    /// this class.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Product
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string Notes { get; set; }

        [DataMember]
        public string Accuracy { get; set; }

        [DataMember]
        public int RoundingRule { get; set; }

        [DataMember]
        public decimal Waste { get; set; }

        [DataMember]
        public ProductUnit ProductUnit { get; set; }

        [DataMember]
        public bool SupplementalToBid { get; set; }

        [DataMember]
        public decimal ProjectedCost { get; set; }
    }

    /// <summary>
    /// The member isStructural keeps a lowercase first letter, and that exact spelling is its
    /// serialized element name.
    /// </summary>
    [DataContract(Namespace = "")]
    public class CustomOption
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Code { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string File { get; set; }

        [DataMember]
        public bool isStructural { get; set; }

        [DataMember]
        public decimal Price { get; set; }
    }

    /// <summary>
    /// A document with its DocumentType and its own Categories. DocumentType also carries a
    /// Categories list, and nothing here relates the two lists.
    /// </summary>
    [DataContract(Namespace = "")]
    public class Document
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public DateTime DateCreated { get; set; }

        [DataMember]
        public DateTime DateModified { get; set; }

        [DataMember]
        public int ParentId { get; set; }

        [DataMember]
        public DocumentType Type { get; set; }

        [DataMember]
        public List<DocumentCategory> Categories { get; set; }
    }

    [DataContract(Namespace = "")]
    public class DocumentCategory
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Name { get; set; }
    }

    /// <summary>
    /// Each of these members has [DataMember]. Because the class has [DataContract], the
    /// DataContractSerializer sends only DataMember-marked members, so all of these travel with
    /// a DocumentType.
    /// </summary>
    [DataContract(Namespace = "")]
    public class DocumentType
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public string ReferenceTable { get; set; }
        [DataMember]
        public string QueryStringKey { get; set; }
        [DataMember]
        public string ValueField { get; set; }
        [DataMember]
        public bool Locked { get; set; }
        [DataMember]
        public List<DocumentTypeExtraColumn> ExtraColumns { get; set; }
        [DataMember]
        public List<DocumentCategory> Categories { get; set; }
    }

    /// <summary>
    /// One extra column defined for a document type. TypeId refers back to the type, and
    /// ColumnOrder is a plain int sort key.
    /// </summary>
    [DataContract(Namespace = "")]
    public class DocumentTypeExtraColumn
    {
        [DataMember]
        public int ExtraColumnId { get; set; }

        [DataMember]
        public int TypeId { get; set; }

        [DataMember]
        public string ColumnName { get; set; }

        [DataMember]
        public int ColumnOrder { get; set; }
    }

    /// <summary>
    /// Carries both [Serializable] and [DataContract]. DataContractSerializer follows the data
    /// contract and sends the three DataMember properties, while serializers that honor only
    /// [Serializable] work from the private fields.
    /// </summary>
    [Serializable]
    [DataContract]
    public class EventData
    {
        /// <summary>
        /// Backing fields for the three properties. GetParameterValue reads _eventParameters
        /// directly, so it always sees the latest value set through EventParameters.
        /// </summary>
        private string _eventName;

        private string _eventParameters;

        private string _sender;

        [DataMember]
        public string EventName
        {
            get { return _eventName; }
            set
            {
                _eventName = value;
            }
        }

        [DataMember]
        public string EventParameters
        {
            get { return _eventParameters; }
            set { _eventParameters = value;}
        }

        [DataMember]
        public string Sender
        {
            get { return _sender; }
            set { _sender = value; }
        }

        /// <summary>
        /// Looks up a value in EventParameters, which holds segments split by ';', each shaped like
        /// key:value. For a segment that starts with integrationContent:, the key is the second
        /// part and the value the third. Null or empty parameters return null, and a key that is
        /// never found also returns null.
        /// </summary>
        public string GetParameterValue(string key)
        {
            if (string.IsNullOrEmpty(_eventParameters))
                return null;
            else
            {
                // Example: with "a:1;integrationContent:b:2;a:3", the key a returns "1" because
                // the first match wins, and the key b returns "2". Keys are not trimmed, and the
                // == comparison is ordinal and case-sensitive.
                string[] args = _eventParameters.Split(';');
                foreach (string arg in args)
                {
                    // Each segment is split again for every read, and only one part is returned,
                    // so a value that itself holds ':' is cut short. For example, k:x:y yields
                    // "x".
                    string theKey = arg.Split(':')[0];
                    int position = 1;
                    if (theKey == "integrationContent")
                    {
                        theKey = arg.Split(':')[1];
                        position = 2;
                    }
                    // If a matching segment has no part at the computed position, as with a bare
                    // key and no colon, the indexer throws IndexOutOfRangeException instead of
                    // returning null.
                    if (theKey == key)
                        return arg.Split(':')[position];
                }
                return null;
            }
        }
    }

    /// <summary>
    /// A house plan with prices, square footage by area, descriptive text, image file names and
    /// feature flags. Stories, Bedrooms, Bathrooms and Garage are strings, not numbers.
    /// </summary>
    [DataContract(Namespace = "")]
    public class House
    {
        [DataMember]
        public int HouseId { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string SalesName { get; set; }

        [DataMember]
        public string PlanNo { get; set; }

        [DataMember]
        public decimal BasePrice { get; set; }

        [DataMember]
        public int BasementSQF { get; set; }

        [DataMember]
        public int FirstSQF { get; set; }
        
        [DataMember]
        public int SecondSQF { get; set; }
        
        [DataMember]
        public int GarageSQF { get; set; }
       
        [DataMember]
        public int HeatedSQF { get; set; }
       
        [DataMember]
        public int TotalSQF { get; set; }
       
        [DataMember]
        public string Description { get; set; }
       
        [DataMember]
        public string Stories { get; set; }
      
        [DataMember]
        public string Bedrooms { get; set; }
      
        [DataMember]
        public string Bathrooms { get; set; }
      
        [DataMember]
        public string Garage { get; set; }
       
        [DataMember]
        public string HomeStyle { get; set; }
       
        [DataMember]
        public string PicFile { get; set; }
       
        [DataMember]
        public string PicFile2 { get; set; }
       
        [DataMember]
        public string ImgBasement { get; set; }
      
        [DataMember]
        public string ImgFirstFloor { get; set; }
       
        [DataMember]
        public string ImgSecondFloor { get; set; }
      
        /// <summary>
        /// These are public fields, not properties, yet still serialized through [DataMember].
        /// DataContractSerializer does not run field initializers when it deserializes, so if
        /// Series is missing from the payload it comes back null rather than a new Series.
        /// </summary>
        [DataMember]
        public Series Series = new Series();

        /// <summary>
        /// The feature flags default to false both on construction and when missing from a payload,
        /// so the initializers here change nothing on either path.
        /// </summary>
        [DataMember]
        public bool FloorPlanner = false;

        [DataMember]
        public bool ExteriorDesigner = false;

        [DataMember]
        public bool InteriorDesigner = false;

        [DataMember]
        public bool MediaCenter = false;

        [DataMember]
        public bool Options = false;
    }

    /// <summary>
    /// A resource attached to a house. It has a title, a priority, a type id, a source, a message
    /// and a Guid file id, and it nests the full House it belongs to.
    /// </summary>
    [DataContract(Namespace = "")]
    public class HouseResource
    {
        [DataMember]
        public int Id { get; set; }

        [DataMember]
        public string Title { get; set; }

        [DataMember]
        public int Priority { get; set; }

        [DataMember]
        public int TypeId { get; set; }

        [DataMember]
        public string Source { get; set; }

        [DataMember]
        public House House { get; set; }

        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public Guid File_Id { get; set; }
    }

}
