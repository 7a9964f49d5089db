/*
 * Extends UserProfile with account data: id, name, password, role, email, message, current
 * password and permissions. One constructor fills only the account members. The other also copies
 * the name, co-buyer, address and phone members from a given UserProfile.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class UserAccount : UserProfile
    {
        public UserAccount() : base(){}

        /// <summary>
        /// Leaves all profile members at their defaults. currentPassword becomes an empty string
        /// when omitted, and message is stored as given, null included.
        /// </summary>
        public UserAccount(string userId, string userName, string password, string role, string email, string message, string currentPassword = "") : base()
        {
            UserId = userId;
            UserName = userName;
            Password = password;
            Role = role;
            Email = email;
            Message = message;
            CurrentPassword = currentPassword;
        }

        /// <summary>
        /// Reads profile directly, so a null profile throws NullReferenceException. Permissions
        /// stays null with either constructor.
        /// </summary>
        public UserAccount(string userId, string userName, string password, string role, string email, string message, UserProfile profile) : base()
        {
            //Account Specific Items
            UserId = userId;
            UserName = userName;
            Password = password;
            Role = role;
            Email = email;
            // Unlike the other constructor, this one turns a null message into an empty string.
            Message = message ?? "";

            // UserProfile Properties
            Address1 = profile.Address1;
            Address2 = profile.Address2;
            Cell = profile.Cell;
            City = profile.City;
            CobuyerFirstName = profile.CobuyerFirstName;
            CobuyerLastName = profile.CobuyerLastName;
            CobuyerPrefix = profile.CobuyerPrefix;
            CobuyerSuffix = profile.CobuyerSuffix;
            Ext = profile.Ext;
            Fax = profile.Fax;
            FirstName = profile.FirstName;
            LastName = profile.LastName;
            Phone = profile.Phone;
            Prefix = profile.Prefix;
            State = profile.State;
            Suffix = profile.Suffix;
            Zip = profile.Zip;
            // CurrentPassword here is the property declared in this class, so the copied value is
            // set on it rather than on the base member of the same name.
            CurrentPassword = profile.CurrentPassword;
        }

        [DataMember]
        public string UserId { get; set; }
        [DataMember]
        public string UserName { get; set; }
        [DataMember]
        public string Password { get; set; }
        [DataMember]
        public string Role { get; set; }
        [DataMember]
        public string Email { get; set; }
        [DataMember]
        public string Message { get; set; }
        [DataMember]
        public string CurrentPassword { get; set; }
        [DataMember]
        public List<Permission> Permissions { get; set; }
    }
}
