/*
 * Copies a user account entity into a shared-library user account in place, assigning each contact
 * and account field directly and then appending a converted copy of each entity permission to the
 * target's permission list.
 */
using System.Collections.Generic;
using Ent = Pipeline.Shared.DataTypes.Entities;
using SharedLib = ZENRERO.Pipeline.SharedLib;

namespace PipelineShell.Helpers
{
    internal static class SharedUserAccountExtension
    {
        internal static void CopyData(this SharedLib.SharedUserAccount pUser, Ent.UserAccount user)
        {
            if (pUser == null)
                pUser = new SharedLib.SharedUserAccount();

            // A null source leaves every existing value on the target unchanged.
            if (user == null)
                return;

            // Fields are assigned straight across, so a null or empty source value overwrites
            // whatever the target held.
            pUser.UserId = user.UserId;
            pUser.UserName = user.UserName;
            pUser.Password = user.Password;
            pUser.Role = user.Role;
            pUser.Email = user.Email;
            pUser.Message = user.Message;
            pUser.CurrentPassword = user.CurrentPassword;

            pUser.Address1 = user.Address1;
            pUser.Address2 = user.Address2;
            pUser.Cell = user.Cell;
            pUser.City = user.City;
            pUser.CobuyerFirstName = user.CobuyerFirstName;
            pUser.CobuyerLastName = user.CobuyerLastName;
            pUser.CobuyerPrefix = user.CobuyerPrefix;
            pUser.CobuyerSuffix = user.CobuyerSuffix;
            pUser.Ext = user.Ext;
            pUser.Fax = user.Fax;
            pUser.FirstName = user.FirstName;
            pUser.LastName = user.LastName;
            pUser.Phone = user.Phone;
            pUser.Prefix = user.Prefix;
            pUser.State = user.State;
            pUser.Suffix = user.Suffix;
            pUser.Zip = user.Zip;

            // Permissions are appended rather than replaced: a target already holding 2 entries,
            // copied from a source with 3, ends with 5.
            if (pUser.Permissions == null)
                pUser.Permissions = new List<SharedLib.SharedPermission>();
            if (user.Permissions != null)
            {
                foreach (Ent.Permission p in user.Permissions)
                {
                    // Each source permission gets its own new shared object, filled by the
                    // SharedPermission CopyData extension.
                    SharedLib.SharedPermission sp = new SharedLib.SharedPermission();
                    sp.CopyData(p);
                    pUser.Permissions.Add(sp);
                }
            }
        }
    }
}
