/*
 * The answer to a logon attempt: a validity flag, a signature string, the user and a message for
 * the caller.
 */
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class LogonResult
    {
        [DataMember]
        public bool ValidUser { get; set; }
        [DataMember]
        public string Signature { get; set; }
        [DataMember]
        public User User { get; set; }
        [DataMember]
        public string ResultMessage { get; set; }
    }
}
