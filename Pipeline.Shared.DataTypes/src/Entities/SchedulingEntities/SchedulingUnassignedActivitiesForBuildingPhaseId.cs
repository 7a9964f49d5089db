/*
 * Activity row with id, code, name and description, the same four members as SchedulingActivity.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class SchedulingUnassignedActivitiesForBuildingPhaseId
    {
        public int Activities_Id { get; set; }

        public string Activities_Code { get; set; }

        public string Activities_Name { get; set; }

        public string Activities_Description { get; set; }
    }
}
