using System.Runtime.Serialization;

namespace Pipeline.Data.DataTypes
{
    /// <summary>
    /// A selection made for an option in a scenario.
    /// </summary>
    [DataContract(Namespace = "")]
    public class OptionSelection
    {
    }
}
