/*
 * Holds the same error details as a data contract and renders them as text under the heading
 * Service Error. The body lists every member on its own indented line, in declaration order.
 */
using System;
using System.Text;

namespace Pipeline.Shared.DataTypes.Services
{
  [System.Runtime.Serialization.DataContract(Namespace = "")]
  public class ServiceError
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
    /// String concatenation turns a null member into empty text, so unset fields still print their
    /// label with an empty value.
    /// </summary>
    public override string ToString()
    {
      var sb = new StringBuilder();
      sb.AppendLine("Service Error:");
      sb.AppendLine("  ErrorId: " + this.ErrorId);
      sb.AppendLine("  ExceptionType: " + this.ExceptionType);
      sb.AppendLine("  Message: " + this.Message);
      sb.AppendLine("  HostName: " + this.HostName);
      // InvariantCulture keeps the timestamp text identical across machines whatever their
      // regional settings.
      sb.AppendLine("  Datetamp: " + this.DateStamp.ToString(System.Globalization.CultureInfo.InvariantCulture));
      sb.AppendLine("  Signature: " + this.Signature);
      sb.AppendLine("  Username: " + this.Username);
      sb.AppendLine("  StackTrace: " + this.StackTrace);
      return sb.ToString();
    }
  }
}
