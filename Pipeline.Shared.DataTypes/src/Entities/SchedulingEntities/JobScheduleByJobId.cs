/*
 * Schedule header for one job, with created, started and completed times and its JobScheduleItem
 * rows. The constructor sets an empty list, so the items are non-null unless replaced.
 */
using System;
using System.Collections.Generic;

namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class JobScheduleByJobId
    {
        public JobScheduleByJobId()
        {
            this.JobScheduleItems = new List<JobScheduleItem>();
        }

        public int JobSchedule_Id { get; set; }

        public int Jobs_Id { get; set; }

        public DateTime JobSchedule_CreatedDate { get; set; }

        public DateTime JobSchedule_StartedDate { get; set; }

        public DateTime JobSchedule_CompletedDate { get; set; }

        public List<JobScheduleItem> JobScheduleItems { get; set; }
    }
}
