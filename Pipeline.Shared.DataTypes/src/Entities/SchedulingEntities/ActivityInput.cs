/*
 * Activity input with id, code, name and description. Activities_Id is nullable, so a request can
 * leave it out.
 */
namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class ActivityInput
    {
        public int? Activities_Id { get; set; }

        public string Activities_Code { get; set; }

        public string Activities_Name { get; set; }

        public string Activities_Description { get; set; }
    }
}
