/*
 * Pairs a building phase id with an activity id.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class InsertBuildingPhaseToActivityInput
    {
        public int BuildingPhases_Id { get; set; }

        public int Activities_Id { get; set; }
    }
}
