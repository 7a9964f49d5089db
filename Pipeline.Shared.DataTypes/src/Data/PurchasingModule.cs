using System.Runtime.Serialization;

namespace Pipeline.Data.DataTypes.PurchasingModule
{
    /// <summary>
    /// Input to add or update a cut-off phase.
    /// </summary>
    [DataContract(Namespace = "")]
    public class InsertUpdateDeleteCutOffPhaseInput
    {
    }

    /// <summary>
    /// Input linking a building phase to a cut-off phase.
    /// </summary>
    [DataContract(Namespace = "")]
    public class InsertUpdateDeleteCutoffPhaseToBuildingPhaseInput
    {
    }

    /// <summary>
    /// Input linking an option group to a cut-off phase.
    /// </summary>
    [DataContract(Namespace = "")]
    public class InsertUpdateDeleteOptionGroupsToCutOffPhasesInput
    {
    }

    /// <summary>
    /// Input linking an option to a cut-off phase.
    /// </summary>
    [DataContract(Namespace = "")]
    public class InsertUpdateDeleteOptionsToCutOffPhasesInput
    {
    }

    /// <summary>
    /// Input to add or update a release group.
    /// </summary>
    [DataContract(Namespace = "")]
    public class InsertUpdateDeleteReleaseGroup
    {
    }

    /// <summary>
    /// Link of a job to a cut-off phase.
    /// </summary>
    [DataContract(Namespace = "")]
    public class JobToCutoffPhase
    {
    }

    /// <summary>
    /// A variance estimate of the purchasing module.
    /// </summary>
    [DataContract(Namespace = "")]
    public class VarianceEstimate
    {
    }
}
