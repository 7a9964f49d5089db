/*
 * Serializable user profile. It holds the user's name with prefix and suffix, phone, extension,
 * cell and fax numbers, a two-line address with city, state and zip, a co-buyer's name parts, and
 * a current password field. It can be created empty or through a constructor that fills every
 * member in one call.
 */
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class UserProfile
    {
        /// <summary>
        /// Leaves every member null.
        /// </summary>
        public UserProfile()
        {
        }

        /// <summary>
        /// Parameters come in a different order from the properties; for example, prefix and suffix
        /// follow zip. currentPassword is optional and becomes an empty string when omitted.
        /// </summary>
        public UserProfile(
            string firstName,
            string lastName,
            string phone,
            string ext,
            string cell,
            string fax,
            string address1,
            string address2,
            string city,
            string state,
            string zip,
            string prefix,
            string suffix,
            string cobuyerFirstName,
            string cobuyerLastName,
            string cobuyerPrefix,
            string cobuyerSuffix,
            string currentPassword = ""
            )
        {
            FirstName = firstName;
            LastName = lastName;
            Phone = phone;
            // Ext, Cell, Fax and Address2 turn a null argument into an empty string. Every other
            // argument is copied as given, so a null first name stays null.
            Ext = ext ?? "";
            Cell = cell ?? "";
            Fax = fax ?? "";
            Address1 = address1;
            Address2 = address2 ?? "";
            City = city;
            State = state;
            Zip = zip;
            Prefix = prefix;
            Suffix = suffix;
            CobuyerFirstName = cobuyerFirstName;
            CobuyerLastName = cobuyerLastName;
            CobuyerPrefix = cobuyerPrefix;
            CobuyerSuffix = cobuyerSuffix;
            CurrentPassword = currentPassword;
        }

        [DataMember] public string FirstName { get; set; }
        [DataMember] public string LastName { get; set; }
        [DataMember] public string Phone { get; set; }
        [DataMember] public string Ext { get; set; }
        [DataMember] public string Cell { get; set; }
        [DataMember] public string Fax { get; set; }
        [DataMember] public string Address1 { get; set; }
        [DataMember] public string Address2 { get; set; }
        [DataMember] public string City { get; set; }
        [DataMember] public string State { get; set; }
        [DataMember] public string Zip { get; set; }
        [DataMember] public string CurrentPassword { get; set; }
        [DataMember] public string Prefix { get; set; }
        [DataMember] public string Suffix { get; set; }
        [DataMember] public string CobuyerFirstName { get; set; }
        [DataMember] public string CobuyerLastName { get; set; }
        [DataMember] public string CobuyerPrefix { get; set; }
        [DataMember] public string CobuyerSuffix { get; set; }
    }
}
