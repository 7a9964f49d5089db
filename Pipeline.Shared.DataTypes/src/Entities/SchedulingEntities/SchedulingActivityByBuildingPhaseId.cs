/*
 * Reduced activity row that carries only the activity's id and name.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class SchedulingActivityByBuildingPhaseId
    {
        public int Activities_Id { get; set; }

        public string Activities_Name { get; set; }
    }
}
