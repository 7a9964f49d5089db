/*
 * Holds an error's id, exception type, message, host, time stamp, signature, user and stack trace
 * as a data contract and renders them as readable text. ToString writes a heading line and then
 * one indented label and value line per member, in declaration order.
 */
using System;
using System.Text;

namespace Pipeline.Shared.DataTypes.Resources
{
  [System.Runtime.Serialization.DataContract(Namespace = "")]
  public class ResourceError
  {
    [System.Runtime.Serialization.DataMember]
    public string ErrorId { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string ExceptionType { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string Message { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string HostName { get; set; }
    [System.Runtime.Serialization.DataMember]
    public DateTime DateStamp { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string Signature { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string Username { get; set; }
    [System.Runtime.Serialization.DataMember]
    public string StackTrace { get; set; }

    /// <summary>
    /// A null member concatenates as empty text, so an unset Message gives the line "  Message: "
    /// with nothing after it; AppendLine ends each line with Environment.NewLine.
    /// </summary>
    public override string ToString()
    {
      var sb = new StringBuilder();
      sb.AppendLine("Resource Error:");
      sb.AppendLine("  ErrorId: " + this.ErrorId);
      sb.AppendLine("  ExceptionType: " + this.ExceptionType);
      sb.AppendLine("  Message: " + this.Message);
      sb.AppendLine("  HostName: " + this.HostName);
      // The invariant culture gives the same MM/dd/yyyy HH:mm:ss shape on every host, whatever the
      // server's locale.
      sb.AppendLine("  Datetamp: " + this.DateStamp.ToString(System.Globalization.CultureInfo.InvariantCulture));
      sb.AppendLine("  Signature: " + this.Signature);
      sb.AppendLine("  Username: " + this.Username);
      sb.AppendLine("  StackTrace: " + this.StackTrace);
      return sb.ToString();
    }
  }
}
