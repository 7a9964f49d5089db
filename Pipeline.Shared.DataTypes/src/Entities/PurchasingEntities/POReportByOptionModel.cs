/*
 * Flat report row that joins a purchase order header, one of its lines, header and line snapshot
 * values, company details, an option-quantity record, status dates, option text and a selection
 * snapshot. The class has no nested types or collections, so one instance holds at most one line,
 * one option-quantity record and one selection snapshot, with the header values in the same object
 * beside them. It has no behavior and no attributes.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.PurchasingEntities
{
    public class POReportByOptionModel
    {
        public System.Int32 PurchaseOrders_Id { get; set; }

        public string PurchaseOrders_Number { get; set; }

        public System.Int32 Jobs_Id { get; set; }

        public System.Int32 Vendors_Id { get; set; }

        public System.Int32 POStatus_Id { get; set; }

        public System.DateTime PurchaseOrders_IssueDate { get; set; }

        public string PurchaseOrders_UserName { get; set; }

        /// <summary>
        /// The header carries its own subtotal, tax and total. The same three-amount pattern recurs
        /// for the line and for the option-quantity record, so each level's amounts must be read
        /// from its own prefix and not mixed with another level's.
        /// </summary>
        public decimal PurchaseOrders_CostSubtotal { get; set; }

        public decimal PurchaseOrders_CostTax { get; set; }

        public decimal PurchaseOrders_CostTotal { get; set; }

        /// <summary>
        /// Nullable, so a row can carry no deleted date; the created and last-edit dates below are
        /// not nullable and hold DateTime.MinValue when never set.
        /// </summary>
        public System.DateTime? PurchaseOrders_DeletedDate { get; set; }

        public DateTime PurchaseOrders_CreatedDate { get; set; }

        public DateTime PurchaseOrders_LastEditDate { get; set; }

        public int PurchaseOrderTypes_Id { get; set; }

        /// <summary>
        /// From here the PurchaseOrderLines_ fields describe a single line; its id, style id and
        /// status id are plain ints, so an unset value reads as 0.
        /// </summary>
        public int PurchaseOrderLines_Id { get; set; }

        public int Styles_Id { get; set; }

        public string PurchaseOrderLines_LineType { get; set; }

        public int POLineStatus_Id { get; set; }

        /// <summary>
        /// Ordered and received quantities are decimals, so partial units are kept as given.
        /// </summary>
        public decimal PurchaseOrderLines_QtyOrdered { get; set; }

        public decimal PurchaseOrderLines_OrderedProductCost { get; set; }

        public decimal PurchaseOrderLines_QtyReceived { get; set; }

        public Boolean PurchaseOrderLines_IncludeInOnOrderSum { get; set; }

        public decimal PurchaseOrderLines_CostSubtotal { get; set; }

        public decimal PurchaseOrderLines_CostTax { get; set; }

        public decimal PurchaseOrderLines_CostTotal { get; set; }

        public System.DateTime? PurchaseOrderLines_DeletedDate { get; set; }

        public System.DateTime PurchaseOrderLines_LastEdited { get; set; }

        public System.DateTime PurchaseOrderLines_Created { get; set; }

        public int Expr2 { get; set; }

        /// <summary>
        /// The POHeaderSnapshotData_ fields are a second set of header values under their own id,
        /// including vendor contact fields, job number, lot, house and elevation ids, and job flags
        /// and price.
        /// </summary>
        public int POHeaderSnapshotData_Id { get; set; }

        public int Expr1 { get; set; }

        public int POHeaderSnapshotData_JobId { get; set; }

        public int POHeaderSnapshotData_BOMGeneralInfoId { get; set; }

        public int POHeaderSnapshotData_GeneratedReportId { get; set; }

        public string POHeaderSnapshotData_VendorCode { get; set; }

        public string POHeaderSnapshotData_VendorName { get; set; }

        public string POHeaderSnapshotData_VendorContact1 { get; set; }

        /// <summary>
        /// The property name is spelled VendoreMail, so code that reads properties by name must use
        /// exactly that spelling.
        /// </summary>
        public string POHeaderSnapshotData_VendoreMail { get; set; }

        public string POHeaderSnapshotData_VendorAddress1 { get; set; }

        public string POHeaderSnapshotData_VendorAddress2 { get; set; }

        public string POHeaderSnapshotData_VendorAddress3 { get; set; }

        public string POHeaderSnapshotData_VendorCity { get; set; }

        public string POHeaderSnapshotData_VendorState { get; set; }

        public string POHeaderSnapshotData_VendorZIP { get; set; }

        public string POHeaderSnapshotData_VendorPhone { get; set; }

        public string POHeaderSnapshotData_VendorPhone2 { get; set; }

        public string POHeaderSnapshotData_VendorMobilePhone { get; set; }

        public string POHeaderSnapshotData_VendorURL { get; set; }

        public string POHeaderSnapshotData_VendorFax { get; set; }

        public string POHeaderSnapshotData_JobNo { get; set; }

        public int POHeaderSnapshotData_LotId { get; set; }

        public int POHeaderSnapshotData_HouseId { get; set; }

        public int POHeaderSnapshotData_JobElevationId { get; set; }

        public string POHeaderSnapshotData_JobAdditionalOptions { get; set; }

        public string POHeaderSnapshotData_JobUserid { get; set; }

        public string POHeaderSnapshotData_StatusCategoriesName { get; set; }

        /// <summary>
        /// Job start and completion dates are strings rather than DateTime, so sorting them
        /// compares text, and date arithmetic needs parsing first.
        /// </summary>
        public string POHeaderSnapshotData_JobStartDate { get; set; }

        public string POHeaderSnapshotData_JobCompletionDate { get; set; }

        public Boolean POHeaderSnapshotData_Jobfp_0 { get; set; }

        public Boolean POHeaderSnapshotData_Jobfp_1 { get; set; }

        public Boolean POHeaderSnapshotData_Jobfp_2 { get; set; }

        public string POHeaderSnapshotData_JobSalesId { get; set; }

        public decimal POHeaderSnapshotData_JobPrice { get; set; }

        public int POHeaderSnapshotData_JobEstimateType { get; set; }

        public string POHeaderSnapshotData_JobImageOriginal { get; set; }

        public string POHeaderSnapshotData_JobImageThumb { get; set; }

        public string POHeaderSnapshotData_JobCustomer { get; set; }

        public int POHeaderSnapshotData_JobReversed { get; set; }

        public int POHeaderSnapshotData_StartsLocationId { get; set; }

        public Boolean POHeaderSnapshotData_JobIsClosed { get; set; }

        /// <summary>
        /// The POLineSnapshotData_ fields hold a line's product, style, unit, building phase,
        /// manufacturer, tax rate, and cost category, code and type details as separate values
        /// under their own id.
        /// </summary>
        public int POLineSnapshotData_Id { get; set; }

        public int Expr3 { get; set; }

        public string POLineSnapshotData_StyleName { get; set; }

        public string POLineSnapshotData_StyleDescription { get; set; }

        public string POLineSnapshotData_StyleUrl { get; set; }

        public string POLineSnapshotData_StyleImage { get; set; }

        public string POLineSnapshotData_ProductCode { get; set; }

        public string POLineSnapshotData_ProductName { get; set; }

        public string POLineSnapshotData_ProductDescription { get; set; }

        public string POLineSnapshotData_ProductNotes { get; set; }

        public int POLineSnapshotData_ProductUnitTypeId { get; set; }

        public string POLineSnapshotData_ProductUnitTypeAbbr { get; set; }

        public string POLineSnapshotData_ProductUnitTypeName { get; set; }

        public string POLineSnapshotData_ProductAccuracy { get; set; }

        public int POLineSnapshotData_ProductRounding { get; set; }

        public decimal POLineSnapshotData_ProductWaste { get; set; }

        public Boolean POLineSnapshotData_ProductSupplementalToBid { get; set; }

        public decimal POLineSnapshotData_ProductProjectedCost { get; set; }

        public string POLineSnapshotData_BuildingPhaseCode { get; set; }

        public string POLineSnapshotData_BuildingPhaseName { get; set; }

        public string POLineSnapshotData_BuildingPhaseNameAbbr { get; set; }

        public string POLineSnapshotData_BuildingPhaseDescription { get; set; }

        public int POLineSnapshotData_BuildingPhasePercentBilled { get; set; }

        /// <summary>
        /// The parent phase appears here only as an int, while ProductBuildingPhase keeps a parent
        /// name instead.
        /// </summary>
        public int POLineSnapshotData_BuildingPhaseParent { get; set; }

        public int POLineSnapshotData_BuildingPhaseTypeId { get; set; }

        public string POLineSnapshotData_BuildingPhaseTypeName { get; set; }

        /// <summary>
        /// bool and Boolean name the same type, so the mixed spellings in this class make no
        /// difference to serialization or comparison.
        /// </summary>
        public bool POLineSnapshotData_BuildingPhaseTaxable { get; set; }

        public int POLineSnapshotData_ManufacturerId { get; set; }

        public string POLineSnapshotData_ManufacturerName { get; set; }

        public string POLineSnapshotData_ManufacturerDescription { get; set; }

        public string POLineSnapshotData_ManufacturerUrl { get; set; }

        public string POLineSnapshotData_ManufacturerImage { get; set; }

        /// <summary>
        /// Only the tax group's rate is carried, not its id or name.
        /// </summary>
        public decimal POLineSnapshotData_TaxGroupRate { get; set; }

        public string POLineSnapshotData_CostCategoryName { get; set; }

        public string POLineSnapshotData_CostCategoryDescription { get; set; }

        public string POLineSnapshotData_CostCodeName { get; set; }

        public string POLineSnapshotData_CostCodeDescription { get; set; }

        public string POLineSnapshotData_CostTypeName { get; set; }

        public string POLineSnapshotData_CostTypeDescription { get; set; }

        public string POLineSnapshotData_SelectionOptionName { get; set; }

        /// <summary>
        /// The Company_ fields are a flat address and contact block for one company, all strings
        /// except Company_Id.
        /// </summary>
        public int Company_Id { get; set; }

        public string Company_Name { get; set; }

        public string Company_Address { get; set; }

        public string Company_Address2 { get; set; }

        public string Company_City { get; set; }

        public string Company_State { get; set; }

        public string Company_Zip { get; set; }

        public string Company_Phone { get; set; }

        public string Company_Extension { get; set; }

        public string Company_Fax { get; set; }

        public string Company_ContactName { get; set; }

        public string Company_Email { get; set; }

        /// <summary>
        /// The PurchaseOrderLineOptionQtys_ fields describe one option-quantity record with its own
        /// line type, dependent-conditions text, quantity and subtotal, tax and total.
        /// </summary>
        public int PurchaseOrderLineOptionQtys_Id { get; set; }

        public string PurchaseOrderLineOptionQtys_LineType { get; set; }

        public string PurchaseOrderLineOptionQtys_DependentConditions { get; set; }

        public decimal PurchaseOrderLineOptionQtys_QtyOrdered { get; set; }

        public decimal PurchaseOrderLineOptionQtys_CostSubtotal { get; set; }

        public decimal PurchaseOrderLineOptionQtys_CostTax { get; set; }

        public decimal PurchaseOrderLineOptionQtys_CostTotal { get; set; }

        /// <summary>
        /// All three status dates are nullable, so a row can carry none, some or all of them.
        /// </summary>
        public System.DateTime? PurchaseOrderStatusDates_Approved { get; set; }

        public System.DateTime? PurchaseOrderStatusDates_Paid { get; set; }

        public System.DateTime? PurchaseOrderStatusDates_SentToAccounting { get; set; }

        public string Lots_Num { get; set; }

        /// <summary>
        /// IsCustomOption sits beside OptionCode, Options_Name and Options_Number; every option
        /// value is a single field, so one row carries one option.
        /// </summary>
        public bool IsCustomOption { get; set; }

        public string OptionCode { get; set; }

        public string Options_Name { get; set; }

        public string Options_Number { get; set; }

        public string OptionsToConfigurations_Notes { get; set; }

        public string SelectionInformation { get; set; }

        /// <summary>
        /// The POLineSelectionSnapshotData_ fields hold one selection's id, name and custom value
        /// text.
        /// </summary>
        public int POLineSelectionSnapshotData_Id { get; set; }

        public string POLineSelectionSnapshotData_SelectionName { get; set; }

        public string POLineSelectionSnapshotData_SelectionCustomValue { get; set; }
    }
}
