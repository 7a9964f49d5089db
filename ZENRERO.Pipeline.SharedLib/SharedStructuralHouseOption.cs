using System;
using System.Collections.Generic;

namespace ZENRERO.Pipeline.SharedLib
{
    /// <summary>
    /// A structural option or elevation as offered on a house.
    /// </summary>
    public class SharedStructuralHouseOption
    {
        public int StructuralHouseOptionId { get; set; }
        public int SquareFootage { get; set; }
        public bool DefaultElevation { get; set; }
        public bool Active { get; set; }
        public string ImageFilename { get; set; }
        public string ImageAbsolutePath { get; set; }
        public string ImageDirectory { get; set; }
        public decimal Cost { get; set; }
        public string Message { get; set; }
        public SharedStructuralOption StructuralOption { get; set; }
        public SharedHouse House { get; set; }
    }

    /// <summary>
    /// A structural option and its selections.
    /// </summary>
    public class SharedStructuralOption
    {
        public int Id { get; set; }
        public string Number { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Salesdescription { get; set; }
        public bool Elevation { get; set; }
        public bool AllowMultiples { get; set; }
        public bool IsGlobalOption { get; set; }
        public decimal Cost { get; set; }
        public int GroupId { get; set; }
        public string GroupName { get; set; }
        public int OptionTypeId { get; set; }
        public string OptionTypeName { get; set; }
        public int OptionRoomId { get; set; }
        public string OptionRoomName { get; set; }
        public List<SharedSelection> OptionSelections { get; set; }
    }

    /// <summary>
    /// A selection of an option, its group and resources.
    /// </summary>
    public class SharedSelection
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public bool IsCustomizable { get; set; }
        public SharedSelectionGroup Group { get; set; }
        public List<SharedSelectionResource> Resources { get; set; }
    }

    /// <summary>
    /// The group a selection belongs to; SortOrder is its position.
    /// </summary>
    public class SharedSelectionGroup
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public int SortOrder { get; set; }
    }

    /// <summary>
    /// A resource (image, document) of a selection.
    /// </summary>
    public class SharedSelectionResource
    {
        public int Id { get; set; }
        public byte ResourceTypeId { get; set; }
        public string ResourceTypeName { get; set; }
        public string Title { get; set; }
        public string Source { get; set; }
        public byte Priority { get; set; }
        public int SelectionId { get; set; }
        public Guid FileId { get; set; }
    }
}
