using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Resources
{
    /// <summary>
    /// RESTFul service contract for users
    /// </summary>
    [ServiceContract]
    public interface IMembershipResource
    {

        /// <summary>
        /// Creates a user
        /// </summary>
        /// <param name="user">User data</param>
        /// <returns>UserAccount</returns>
        [OperationContract]
        [WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare)]
        UserAccount CreateUser(UserAccount user);

		[OperationContract]
		[WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare)]
		UserAccount UpdateUser(UserAccount user);

        /// <summary>
        /// Gets the users by role.
        /// </summary>
        /// <returns>List of user accounts</returns>
        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        List<UserAccount> GetUsersByRole(string Role);

        [OperationContract]
        [WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
        UserAccount GetUserById(string Id);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		UserAccount GetUserByResetId(string Id);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		bool DetermineResetPasswordAllowability(string Id);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		bool UpdateUserRole(string AuthorizingUserName, string RoleChangeUserName, string RoleName);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		UserAccount GetUserByName(string userName);
		
		/// <summary>
		/// Gets user's permissions by module
		/// </summary>
		/// <param name="userName">User to check permissions for</param>
		/// <param name="moduleName">Module name</param>
		/// <returns>List of permissions for user</returns>
		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		List<Permission> GetPermissionsByUserNameAndModuleName(string userName, string moduleName);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		string GetVersion();

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		bool ProcessResetPasswordRequest(string UserId, string NewPassword);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		bool ConfirmUserEmail(string Username, string Email);

		[OperationContract]
		[WebGet(BodyStyle = WebMessageBodyStyle.Bare)]
		bool CreateResetPasswordRequest(string Username, string ResetId, string Email);
    }
}
