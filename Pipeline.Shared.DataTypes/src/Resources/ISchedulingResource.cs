/*
 * Declares the WCF REST contract for scheduling: master activities, the links between building
 * phases and activities, job schedules and the task items inside a schedule. Reads map to GET,
 * creates and updates map to POST with one input object as the body, and removals map to DELETE
 * with keys taken from the URI path. Every write returns an int and every lookup returns an entity
 * or a list of entities from the scheduling entity namespace. The interface holds no state; a host
 * supplies the implementation and binding.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities.SchedulingEntities;

namespace Pipeline.Shared.DataTypes.Resources
{
    [ServiceContract]
    public interface ISchedulingResource
    {
        /*  Activities Api */

        [OperationContract, WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<SchedulingActivity> GetAllMasterTasks();

        /// <summary>
        /// With no UriTemplate, WebGet uses the method name as the relative address, so each
        /// parameterless read is served at its own name; Bare leaves the returned list unwrapped in
        /// the response.
        /// </summary>
        [OperationContract, WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<SchedulingBuildingPhaseToActivity> GetAllBuildingPhaseToActivity();

        /// <summary>
        /// UriTemplate path variables bind only to string parameters, which is why every path-bound
        /// key in this contract is typed String whatever it names.
        /// </summary>
        [OperationContract, WebGet(UriTemplate = "GetMasterTasksById/{Activities_Id}")]
        SchedulingActivity GetMasterTasksById(String Activities_Id);

        /// <summary>
        /// The code lookup mirrors the id lookup; each key has its own literal route prefix, so the
        /// two templates cannot collide.
        /// </summary>
        [OperationContract, WebGet(UriTemplate = "GetMasterTasksByCode/{Activities_Code}")]
        SchedulingActivity GetMasterTasksByCode(String Activities_Code);

        [OperationContract, WebGet(UriTemplate = "GetUnassignedBuildingPhasesForActivityId/{Activities_Id}")]
        List<SchedulingUnassignedBuildingPhasesForActivityId> GetUnassignedBuildingPhasesForActivityId(String Activities_Id);

        [OperationContract, WebGet(UriTemplate = "GetActivityByBuildingPhaseId/{BuildingPhases_Id}")]
        List<SchedulingActivityByBuildingPhaseId> GetActivityByBuildingPhaseId(String BuildingPhases_Id);

        [OperationContract, WebGet(UriTemplate = "GetUnassignedActivitiesForBuildingPhaseId/{BuildingPhases_Id}")]
        List<SchedulingUnassignedActivitiesForBuildingPhaseId> GetUnassignedActivitiesForBuildingPhaseId(String BuildingPhases_Id);

        /// <summary>
        /// WebInvoke defaults to a bare body style, so the ActivityInput is the whole request body
        /// rather than a member of a wrapper object; the same holds for every single-input POST
        /// below.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "CreateMasterTask")]
        int CreateMasterTask(ActivityInput input);

        /// <summary>
        /// Update by id and update by code take the same ActivityInput type, so the route chosen,
        /// not the payload shape, selects the key.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateMasterTaskById")]
        int UpdateMasterTaskById(ActivityInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateMasterTaskByCode")]
        int UpdateMasterTaskByCode(ActivityInput input);

        /// <summary>
        /// The key comes only from the path, so these DELETE routes need no request body.
        /// </summary>
        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteMasterTask/{Activities_Id}")]
        int DeleteMasterTask(String Activities_Id);

        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteMasterTaskByCode/{Activities_Code}")]
        int DeleteMasterTaskByCode(String Activities_Code);


        /*  Building Phase to Activity API */

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "BuildingPhaseTaskAssignments")]
        int BuildingPhaseTaskAssignments(InsertBuildingPhaseToActivityInput input);

        /// <summary>
        /// Unassignment reuses InsertBuildingPhaseToActivityInput, so assignment and removal send
        /// the same payload shape and differ only by route.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "BuildingPhaseTaskUnAssignments")]
        int BuildingPhaseTaskUnAssignments(InsertBuildingPhaseToActivityInput input);

        /// <summary>
        /// Keyed by building phase alone, unlike the unassignment above, which takes a full input
        /// object.
        /// </summary>
        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteBuildingPhaseToActivity/{BuildingPhases_Id}")]
        int DeleteBuildingPhaseToActivity(String BuildingPhases_Id);


        /*  Schedule API */

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "CreateSchedule")]
        int CreateSchedule(JobScheduleInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateScheduleById")]
        int UpdateScheduleById(JobScheduleInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateScheduleByJobNumber")]
        int UpdateScheduleByJobNumber(JobScheduleInput input);

        /// <summary>
        /// Status updates share JobScheduleInput with the full updates; only the route tells the
        /// two apart.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateScheduleStatusById")]
        int UpdateScheduleStatusById(JobScheduleInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateScheduleStatusByJobNumber")]
        int UpdateScheduleStatusByJobNumber(JobScheduleInput input);

        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteScheduleById/{JobSchedule_Id}")]
        int DeleteScheduleById(String JobSchedule_Id);

        /// <summary>
        /// The job number arrives as a path string, just as the schedule id does in the route
        /// above.
        /// </summary>
        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteScheduleByJobNumber/{JobNumber}")]
        int DeleteScheduleByJobNumber(String JobNumber);

        [OperationContract, WebGet(UriTemplate = "GetJobScheduleByJobId/{Jobs_Id}")]
        List<JobScheduleByJobId> GetJobScheduleByJobId(String Jobs_Id);


        /*  Schedule  */

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "CreateTaskForSchedule")]
        int CreateTaskForSchedule(JobScheduleItemsInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "CreateTaskForScheduleByJobNumber")]
        int CreateTaskForScheduleByJobNumber(JobScheduleItemsInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateTaskForSchedule")]
        int UpdateTaskForSchedule(JobScheduleItemsInput input);

        [OperationContract, WebInvoke(Method = "POST", UriTemplate = "UpdateTaskForScheduleByJobNumber")]
        int UpdateTaskForScheduleByJobNumber(JobScheduleItemsInput input);

        /// <summary>
        /// Both segments must be present for this template to match, and each is bound by name to
        /// the parameter of the same name.
        /// </summary>
        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteTaskForSchedule/{JobSchedule_Id}/{JobScheduleItems_ActivityId}")]
        int DeleteTaskForSchedule(String JobSchedule_Id, String JobScheduleItems_ActivityId);

        /// <summary>
        /// Mirrors the id route above segment for segment, using the schedule code and the activity
        /// code instead.
        /// </summary>
        [OperationContract, WebInvoke(Method = "DELETE", UriTemplate = "DeleteTaskForScheduleByCode/{JobSchedule_Code}/{JobScheduleItems_ActivityCode}")]
        int DeleteTaskForScheduleByCode(String JobSchedule_Code, String JobScheduleItems_ActivityCode);

        /// <summary>
        /// Lists the items under one schedule, keyed by the same schedule id that
        /// DeleteTaskForSchedule takes.
        /// </summary>
        [OperationContract, WebGet(UriTemplate = "GetJobScheduleItemsByScheduleId/{JobSchedule_Id}")]
        List<JobScheduleItem> GetJobScheduleItemsByScheduleId(String JobSchedule_Id);


        /*  Job Schedule  */

        [OperationContract, WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<JobScheduleByJobId> GetAllJobSchedules();

        /// <summary>
        /// Returns the same JobScheduleByJobId type as GetJobScheduleByJobId and
        /// GetAllJobSchedules, so clients read all three with one shape.
        /// </summary>
        [OperationContract, WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<JobScheduleByJobId> GetAllUncompletedJobSchedules();
    }
}
