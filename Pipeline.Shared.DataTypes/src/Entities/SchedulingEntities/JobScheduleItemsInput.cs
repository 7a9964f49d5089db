/*
 * Input form of a schedule line. It has the same fields as JobScheduleItem, but with a nullable
 * item id and an added JobNumber.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class JobScheduleItemsInput
    {
        /// <summary>
        /// Both dates default to 1 January 1900 rather than DateTime.MinValue, the same value
        /// JobScheduleInput uses for its dates.
        /// </summary>
        public JobScheduleItemsInput()
        {
            this.JobScheduleItems_DateStarted = new DateTime(1900, 01, 01);
            this.JobScheduleItems_DateCompleted = new DateTime(1900, 01, 01);
        }

        public int? JobScheduleItems_Id { get; set; }

        public int JobSchedule_Id { get; set; }

        public string JobNumber { get; set; }

        public int JobScheduleItems_ActivityId { get; set; }

        public string JobScheduleItems_ActivityCode { get; set; }

        public string JobScheduleItems_ActivityName { get; set; }

        public string JobScheduleItems_ActivitiesDescription { get; set; }

        public int JobScheduleItems_BuildingPhaseId { get; set; }

        public string JobScheduleItems_BuildingPhaseCode { get; set; }

        public string JobScheduleItems_BuildingPhaseName { get; set; }

        public DateTime JobScheduleItems_DateStarted { get; set; }

        public DateTime JobScheduleItems_DateCompleted { get; set; }
    }
}
