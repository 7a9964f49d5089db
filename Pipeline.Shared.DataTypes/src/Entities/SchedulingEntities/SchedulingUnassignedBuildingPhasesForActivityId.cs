/*
 * Building phase row that holds only its id and name.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class SchedulingUnassignedBuildingPhasesForActivityId
    {
        public int BuildingPhases_Id { get; set; }

        public string BuildingPhases_Name { get; set; }
    }
}
