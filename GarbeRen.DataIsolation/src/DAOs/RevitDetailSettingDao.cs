/*
 * Loads and stores the detail-generation settings kept under a DetailSettings element of one XML
 * file, using an injected XML service to check, load and save the file. GetDetailSettings copies
 * each known child element or attribute into a property of a settings DTO. Where a node is
 * missing, the DTO default stays; where text does not parse, the value falls back to false or 0.
 * SaveDetailSettings empties the DetailSettings element and writes every setting again. The two
 * methods therefore share one set of element and attribute names, which must match exactly on both
 * sides for values to round-trip.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    // This is used to get and set the settings for the reference project model when generating the details
    public class RevitDetailSettingDao : IRevitDetailSettingDao
    {       
        /// <summary>
        /// Path of the XML file that holds the settings; it is also what getDatabaseIdentifier
        /// returns.
        /// </summary>
        private readonly string garberenXmlPath;
        /// <summary>
        /// Service that does every file check, load and save for this class; all calls pass the
        /// path above.
        /// </summary>
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// The identifier is the XML path itself, so two instances built on the same path report
        /// the same identifier.
        /// </summary>
        public string getDatabaseIdentifier()
        {
            return this.garberenXmlPath;
        }

        /// <summary>
        /// Builds a fresh DTO on each call and fills it from the document the service returns.
        /// </summary>
        public RevitDetailSettingsModelDto GetDetailSettings()
        {
            var result = new RevitDetailSettingsModelDto();
            // When the service's root check for DetailSettings fails, the caller gets an empty DTO
            // with default values rather than an exception.
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "DetailSettings", true)) return result;

            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            var detailSettingsElem = xdoc.Root.Element("DetailSettings");
            // Element returns only the first child with a given name, so if duplicates exist the
            // first one wins for every setting read below.
            var referenceProjectElem = detailSettingsElem.Element("ReferenceProject");
            if (referenceProjectElem != null)
            {
                var referenceProjectAttribute = referenceProjectElem.Attribute("FilePath");
                if (referenceProjectAttribute != null) result.ReferenceProject = referenceProjectAttribute.Value;
            }
            var templateSheetElem = detailSettingsElem.Element("TemplateSheet");
            if (templateSheetElem != null)
            {
                var uniqueIdAttribute = templateSheetElem.Attribute("UniqueId");
                if (uniqueIdAttribute != null) result.TemplateSheetUniqueId = uniqueIdAttribute.Value;
            }
            var templateViewTitleElem = detailSettingsElem.Element("TemplateViewTitle");
            if (templateViewTitleElem != null)
            {
                var uniqueIdAttribute = templateViewTitleElem.Attribute("UniqueId");
                if (uniqueIdAttribute != null) result.TemplateViewTitleUniqueId = uniqueIdAttribute.Value;
            }
            // The GUID is kept as raw text and is not checked to be a valid GUID.
            var destinationProjectElem = detailSettingsElem.Element("DestinationProject");
            if (destinationProjectElem != null)
            {
                var guidAttribute = destinationProjectElem.Attribute("GUID");
                if (guidAttribute != null) result.DestinationProjectGUID = guidAttribute.Value;
            }
            var UseTemplateSheetParametersElem = detailSettingsElem.Element("UseTemplateSheetParameters");
            // bool.TryParse accepts True or False in any letter case, which covers the lower-case
            // true/false that XElement writes on save. Any other text, or an empty element, sets
            // false.
            if (UseTemplateSheetParametersElem != null) result.UseTemplateSheetParameters = bool.TryParse(UseTemplateSheetParametersElem.Value, out bool useTemplateSheetParameters) ? useTemplateSheetParameters : false;
            // This element name must match the one SaveDetailSettings writes for the same setting
            // exactly, spelling included, or the value reads back as the DTO default.
            var ReplaceAllExistingDetailsElem = detailSettingsElem.Element("ReplaceAllExisitngDetails");
            if (ReplaceAllExistingDetailsElem != null) result.ReplaceAllExistingDetails = bool.TryParse(ReplaceAllExistingDetailsElem.Value, out bool replaceAllExistingDetails) ? replaceAllExistingDetails : false;
            var RemoveAllUnassignedDetailsDetailBubblesElem = detailSettingsElem.Element("RemoveAllUnassignedDetailsDetailBubbles");
            if (RemoveAllUnassignedDetailsDetailBubblesElem != null) result.RemoveAllUnassignedDetailsDetailBubbles = bool.TryParse(RemoveAllUnassignedDetailsDetailBubblesElem.Value, out bool removeBubbles) ? removeBubbles : false;
            var xElem = detailSettingsElem.Element("X");
            // double.TryParse here uses the invariant culture, matching the invariant form in which
            // XElement writes numbers, so a saved "1.5" reads back the same on any machine.
            if (xElem != null) result.X = double.TryParse(xElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double x) ? x : 0;
            var yElem = detailSettingsElem.Element("Y");
            if (yElem != null) result.Y = double.TryParse(yElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double y) ? y : 0;
            var noOfRowsElem = detailSettingsElem.Element("NoOfRows");
            // int.TryParse here uses the current culture and integer style, so text such as 2.5 or
            // an empty element gives 0.
            if (noOfRowsElem != null) result.NoOfRows = int.TryParse(noOfRowsElem.Value, out int rows) ? rows : 0;
            var noOfColsElem = detailSettingsElem.Element("NoOfColumns");
            if (noOfColsElem != null) result.NoOfColumns = int.TryParse(noOfColsElem.Value, out int cols) ? cols : 0;
            var areaWidthElem = detailSettingsElem.Element("AreaWidth");
            if (areaWidthElem != null) result.AreaWidth = double.TryParse(areaWidthElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double width) ? width : 0;
            var areaHeightElem = detailSettingsElem.Element("AreaHeight");
            if (areaHeightElem != null) result.AreaHeight = double.TryParse(areaHeightElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double height) ? height : 0;
            var titleVerticalOffsetElem = detailSettingsElem.Element("TitleVerticalOffset");
            if (titleVerticalOffsetElem != null) result.TitleVerticalOffset = double.TryParse(titleVerticalOffsetElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double verticalOffset) ? verticalOffset : 0;
            var titleHorizontalOffsetElem = detailSettingsElem.Element("TitleHorizontalOffset");
            if (titleHorizontalOffsetElem != null) result.TitleHorizontalOffset = double.TryParse(titleHorizontalOffsetElem.Value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double horizontalOffset) ? horizontalOffset : 0;
            var sheetSortElem = detailSettingsElem.Element("SheetSort");
            // String settings take the element's text, so an element saved from a null property
            // (written as an empty element) reads back as an empty string, not null.
            if (sheetSortElem != null) result.SheetSort = sheetSortElem.Value;
            var sheetSubsortElem = detailSettingsElem.Element("SheetSubsort");
            if (sheetSubsortElem != null) result.SheetSubsort = sheetSubsortElem.Value;
            var sheetNameElem = detailSettingsElem.Element("SheetName");
            if (sheetNameElem != null) result.SheetName = sheetNameElem.Value;
            var sheetNumberElem = detailSettingsElem.Element("SheetNumber");
            if (sheetNumberElem != null) result.SheetNumber = sheetNumberElem.Value;
            var groupDetailsBySortElem = detailSettingsElem.Element("GroupDetailsBySort");
            if (groupDetailsBySortElem != null) result.GroupDetailsBySort = bool.TryParse(groupDetailsBySortElem.Value, out bool groupDetailsBySort) ? groupDetailsBySort : false;
            // Every child of SortSubSortRows is read whatever its element name. A missing
            // container gives an empty sequence, so the loop does not run.
            var sortSubSortElements = (detailSettingsElem.Element("SortSubSortRows")?.Elements() ?? Enumerable.Empty<XElement>()).Select(xelem => xelem);
            if (sortSubSortElements.Count() > 0)
            {
                foreach (var sortSubSortElem in sortSubSortElements)
                {
                    var ssSortSubSortRow = new RevitSortSubSortRowDataModelDto();
                    // Each attribute is optional; an absent one leaves that row property at the
                    // DTO default.
                    if (sortSubSortElem.Attribute("Sort") != null) ssSortSubSortRow.Sort = sortSubSortElem.Attribute("Sort").Value;
                    if (sortSubSortElem.Attribute("SubSort") != null) ssSortSubSortRow.SubSort = sortSubSortElem.Attribute("SubSort").Value;
                    if (sortSubSortElem.Attribute("SheetName") != null) ssSortSubSortRow.SheetName = sortSubSortElem.Attribute("SheetName").Value;
                    if (sortSubSortElem.Attribute("InitialSheetNumber") != null) ssSortSubSortRow.InitialSheetNumber = sortSubSortElem.Attribute("InitialSheetNumber").Value;
                    result.SortSubSortRows.Add(ssSortSubSortRow);

                }
            }
            // Rebuilds three levels: a child with UniqueId becomes a file DTO, each of its
            // children with a Name becomes a category, and each grandchild with both Name and
            // Value becomes an entry. Nodes missing their key attributes are skipped at whatever
            // level they sit.
            var templateSheetDetailsFilesElements = (detailSettingsElem.Element("TemplateSheetDetails")?.Elements() ?? Enumerable.Empty<XElement>()).Select(xelem => xelem);
            if (templateSheetDetailsFilesElements.Count() > 0)
            {
                foreach (var templateSheetDetailFileElem in templateSheetDetailsFilesElements)
                {
                    var uniqueIdElem = templateSheetDetailFileElem.Attribute("UniqueId");
                    if (uniqueIdElem == null) continue;
                    var templateSheetDetailsfile = new RevitTemplateSheetDetailsFileDto() { TemplateSheetUniqueId = uniqueIdElem.Value };
                    // Loop through the categories
                    foreach (var categoryElem in templateSheetDetailFileElem.Elements())
                    {
                        var nameElem = categoryElem.Attribute("Name");
                        if (nameElem == null) continue;
                        var templateSheetDetailsCategory = new RevitTemplateSheetDetailsCategoryDto() { Name = nameElem.Value };
                        // Loop through the details within the category
                        foreach (var detailsEntryElem in categoryElem.Elements())
                        {
                            var entryNameElem = detailsEntryElem.Attribute("Name");
                            var entryValueElem = detailsEntryElem.Attribute("Value");
                            // Example: an Entry with Name "Mark" but no Value attribute is skipped
                            // here. Its category is still added, possibly with no entries.
                            if (entryNameElem == null || entryValueElem == null) continue;
                            var templateSheetDetailsEntry = new RevitTemplateSheetDetailsEntryDto() { Name = entryNameElem.Value, Value = entryValueElem.Value };
                            templateSheetDetailsCategory.Entries.Add(templateSheetDetailsEntry);
                        }
                        templateSheetDetailsfile.TemplateSheetDetails.Add(templateSheetDetailsCategory);
                    }

                    result.TemplateSheetDetailsFiles.Add(templateSheetDetailsfile);
                }
            }
            
            var pdfOutputSheetSetNamesElem = detailSettingsElem.Element("PDFOutputSheetSetNames");
            if (pdfOutputSheetSetNamesElem != null)
            {
                // Only children named SheetSetName are taken, and those with empty text are
                // skipped. The explicit string casts give null for an absent attribute, which
                // matches the save side leaving empty attributes out.
                foreach (var sheetSetNameElem in pdfOutputSheetSetNamesElem.Elements("SheetSetName"))
                {
                    if (string.IsNullOrEmpty(sheetSetNameElem.Value)) continue;
                    result.PDFOutputSheetSets.Add(new RevitPDFOutputSheetSetDto
                    {
                        SheetSetName = sheetSetNameElem.Value,
                        InsertPosition = (string)sheetSetNameElem.Attribute("insertPosition"),
                        AfterSheetNumber = (string)sheetSetNameElem.Attribute("afterSheetNumber")
                    });
                }
            }

            return result;
        }

        /// <summary>
        /// Rewrites the whole DetailSettings section from the DTO. The file is created first if
        /// needed, then the same root check as the reader runs, and a failed check returns without
        /// writing anything.
        /// </summary>
        public void SaveDetailSettings(RevitDetailSettingsModelDto detailModel)
        {
            this.garbeRenXmlService.CreateNewFileIfDontExist(this.garberenXmlPath);

            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "DetailSettings", true)) return;
            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            var detailSettingsElem = xdoc.Root.Element("DetailSettings");
            // Clearing all children and attributes first matters because new elements are
            // appended. The reader takes the first element of each name, so a stale copy left in
            // front would win over the newly written value.
            detailSettingsElem.RemoveAll();

            var referenceProjectElem = new XElement("ReferenceProject");
            // XAttribute throws ArgumentNullException for a null value. ReferenceProject and the
            // three other attribute-backed strings that follow must therefore be non-null before
            // saving.
            referenceProjectElem.Add(new XAttribute("FilePath", detailModel.ReferenceProject));
            detailSettingsElem.Add(referenceProjectElem);

            var templateSheetElem = new XElement("TemplateSheet");
            templateSheetElem.Add(new XAttribute("UniqueId", detailModel.TemplateSheetUniqueId));
            detailSettingsElem.Add(templateSheetElem);

            var templateViewTitleElem = new XElement("TemplateViewTitle");
            templateViewTitleElem.Add(new XAttribute("UniqueId", detailModel.TemplateViewTitleUniqueId));
            detailSettingsElem.Add(templateViewTitleElem);

            var destinationProjectElem = new XElement("DestinationProject");
            destinationProjectElem.Add(new XAttribute("GUID", detailModel.DestinationProjectGUID));
            detailSettingsElem.Add(destinationProjectElem);

            // XElement writes bool and number content in invariant XML form, such as true or 1.5,
            // which is the form the reader parses back.
            var UseTemplateSheetParametersElem = new XElement("UseTemplateSheetParameters", detailModel.UseTemplateSheetParameters);
            detailSettingsElem.Add(UseTemplateSheetParametersElem);

            var ReplaceAllExistingDetailsElem = new XElement("ReplaceAllExisitngDetails", detailModel.ReplaceAllExistingDetails);
            detailSettingsElem.Add(ReplaceAllExistingDetailsElem);

            var RemoveAllUnassignedDetailsDetailBubblesElem = new XElement("RemoveAllUnassignedDetailsDetailBubbles", detailModel.RemoveAllUnassignedDetailsDetailBubbles);
            detailSettingsElem.Add(RemoveAllUnassignedDetailsDetailBubblesElem);

            var xElem = new XElement("X", detailModel.X);
            detailSettingsElem.Add(xElem);

            var yElem = new XElement("Y", detailModel.Y);
            detailSettingsElem.Add(yElem);

            var noOfRowsElem = new XElement("NoOfRows", detailModel.NoOfRows);
            detailSettingsElem.Add(noOfRowsElem);

            var noOfColumnsElem = new XElement("NoOfColumns", detailModel.NoOfColumns);
            detailSettingsElem.Add(noOfColumnsElem);

            var areaWidthElem = new XElement("AreaWidth", detailModel.AreaWidth);
            detailSettingsElem.Add(areaWidthElem);

            var areaHeightElem = new XElement("AreaHeight", detailModel.AreaHeight);
            detailSettingsElem.Add(areaHeightElem);

            var titleVertOffsetElem = new XElement("TitleVerticalOffset", detailModel.TitleVerticalOffset);
            detailSettingsElem.Add(titleVertOffsetElem);

            var titleHorizOffsetElem = new XElement("TitleHorizontalOffset", detailModel.TitleHorizontalOffset);
            detailSettingsElem.Add(titleHorizOffsetElem);

            // A null string here yields an empty element, which the reader then returns as an
            // empty string.
            var sheetSortElem = new XElement("SheetSort", detailModel.SheetSort);
            detailSettingsElem.Add(sheetSortElem);

            var sheetSubSortElem = new XElement("SheetSubsort", detailModel.SheetSubsort);
            detailSettingsElem.Add(sheetSubSortElem);

            var sheetNameElem = new XElement("SheetName", detailModel.SheetName);
            detailSettingsElem.Add(sheetNameElem);

            var sheetNumberElem = new XElement("SheetNumber", detailModel.SheetNumber);
            detailSettingsElem.Add(sheetNumberElem);

            var groupDetailsBySortElem = new XElement("GroupDetailsBySort", detailModel.GroupDetailsBySort);
            detailSettingsElem.Add(groupDetailsBySortElem);

            //Grouping result
            var sortSubSortElem = new XElement("SortSubSortRows");
            // Each row is written with all four attributes, so every row property must be
            // non-null. The element name SortSubSortRow is not checked by the reader, which takes
            // any child name.
            foreach (var row in detailModel.SortSubSortRows)
            {
                var sortSubSortRowElem = new XElement("SortSubSortRow");
                sortSubSortRowElem.Add(new XAttribute("SheetName", row.SheetName));
                sortSubSortRowElem.Add(new XAttribute("InitialSheetNumber", row.InitialSheetNumber));
                sortSubSortRowElem.Add(new XAttribute("Sort", row.Sort));
                sortSubSortRowElem.Add(new XAttribute("SubSort", row.SubSort));
                sortSubSortElem.Add(sortSubSortRowElem);
            }
            detailSettingsElem.Add(sortSubSortElem);

            //Template Sheet Details(DetailComponents)
            var templateSheetDetailsFilesElem = new XElement("TemplateSheetDetails");
            // Writes the TemplateSheet, Category, Entry nesting that the reader walks. UniqueId
            // and each category Name must be non-null for the same XAttribute reason.
            foreach (var templateSheetDetailsFile in detailModel.TemplateSheetDetailsFiles)
            {
                // add templatesheet detailcomponents
                var templateSheetElement = new XElement("TemplateSheet");
                templateSheetElement.Add(new XAttribute("UniqueId", templateSheetDetailsFile.TemplateSheetUniqueId));
                foreach (var templateSheetDetailsCategory in templateSheetDetailsFile.TemplateSheetDetails)
                {
                    // add detailcomponent categories
                    var detailCompCatElement = new XElement("Category");
                    detailCompCatElement.Add(new XAttribute("Name", templateSheetDetailsCategory.Name));
                    foreach (var detailsEntry in templateSheetDetailsCategory.Entries)
                    {
                        // add detail entries
                        var detailCompEntryElement = new XElement("Entry");
                        detailCompEntryElement.Add(new XAttribute("Name", detailsEntry.Name));
                        // An entry whose Value cannot become an attribute, such as a null Value,
                        // is still written with its Name only. The reader then skips it, because
                        // it needs both attributes.
                        try
                        {
                            detailCompEntryElement.Add(new XAttribute("Value", detailsEntry.Value));
                        }
                        catch (Exception) { }

                        detailCompCatElement.Add(detailCompEntryElement);
                    }
                    templateSheetElement.Add(detailCompCatElement);
                }
                templateSheetDetailsFilesElem.Add(templateSheetElement);
            }
            detailSettingsElem.Add(templateSheetDetailsFilesElem);
            
            var pdfOutputSheetSetNamesElem = new XElement("PDFOutputSheetSetNames");
            foreach (var sheetSetName in detailModel.PDFOutputSheetSets)
            {
                // Null rows and rows without a sheet set name are dropped. Empty insertPosition or
                // afterSheetNumber values are left off, so they read back as null.
                if (string.IsNullOrEmpty(sheetSetName?.SheetSetName)) continue;
                var sheetSetNameElem = new XElement("SheetSetName", sheetSetName.SheetSetName);
                if (!string.IsNullOrEmpty(sheetSetName.InsertPosition)) sheetSetNameElem.Add(new XAttribute("insertPosition", sheetSetName.InsertPosition));
                if (!string.IsNullOrEmpty(sheetSetName.AfterSheetNumber)) sheetSetNameElem.Add(new XAttribute("afterSheetNumber", sheetSetName.AfterSheetNumber));
                pdfOutputSheetSetNamesElem.Add(sheetSetNameElem);
            }
            detailSettingsElem.Add(pdfOutputSheetSetNamesElem);

            // The changes above exist only in the loaded document until it is passed to SaveXdoc
            // here.
            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath, false);
        }     
        /// <summary>
        /// Both arguments are required; a null one throws ArgumentNullException at construction
        /// rather than on the first read or write.
        /// </summary>
        public RevitDetailSettingDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
