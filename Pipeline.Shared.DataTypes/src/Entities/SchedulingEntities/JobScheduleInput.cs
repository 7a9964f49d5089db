/*
 * Job schedule input with a nullable schedule id, a job id, a job number and three dates.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class JobScheduleInput
    {
        /// <summary>
        /// All three dates start at 1 January 1900 rather than DateTime.MinValue, so an unset date
        /// carries that fixed value.
        /// </summary>
        public JobScheduleInput()
        {
            this.JobSchedule_CreatedDate = new DateTime(1900, 01, 01);
            this.JobSchedule_StartedDate = new DateTime(1900, 01, 01);
            this.JobSchedule_CompletedDate = new DateTime(1900, 01, 01);
        }

        public int? JobSchedule_Id { get; set; }

        public int Jobs_Id { get; set; }

        public string JobNumber { get; set; }

        public DateTime JobSchedule_CreatedDate { get; set; }

        public DateTime JobSchedule_StartedDate { get; set; }

        public DateTime JobSchedule_CompletedDate { get; set; }
    }
}
