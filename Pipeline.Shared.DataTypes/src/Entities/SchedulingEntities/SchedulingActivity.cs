/*
 * Activity record with id, code, name and description, all plain settable properties.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class SchedulingActivity
    {
        public int Activities_Id { get; set; }

        public string Activities_Code { get; set; }

        public string Activities_Name { get; set; }

        public string Activities_Description { get; set; }
    }
}
