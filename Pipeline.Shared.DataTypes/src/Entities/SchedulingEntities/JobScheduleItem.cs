/*
 * One schedule line. It holds its own id, the JobSchedule_Id of its parent schedule, the
 * activity's id, code, name and description, the building phase's id, code and name, and start and
 * completion times. JobScheduleByJobId holds these lines in its JobScheduleItems list.
 */
using System;

namespace Pipeline.Shared.DataTypes.Entities.SchedulingEntities
{
    public class JobScheduleItem
    {
        public int JobScheduleItems_Id { get; set; }

        public int JobSchedule_Id { get; set; }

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
