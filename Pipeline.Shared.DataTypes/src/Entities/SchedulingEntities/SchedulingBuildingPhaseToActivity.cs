/*
 * One building phase paired with one activity. It carries the phase's id and name and the
 * activity's id, code, name and description.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class SchedulingBuildingPhaseToActivity
    {
        public int BuildingPhases_Id { get; set; }

        public string BuildingPhases_Name { get; set; }

        public int Activities_Id { get; set; }

        public string Activities_Code { get; set; }

        public string Activities_Name { get; set; }

        public string Activities_Description{ get; set; }
    }
}
