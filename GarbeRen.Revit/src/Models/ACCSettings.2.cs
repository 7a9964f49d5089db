/*
 * Holds sign-in details and token values for the ACC account, and can load a filled copy from a
 * JSON file in the folder of the executable named in the app settings. All state sits in plain
 * properties with backing fields, so Newtonsoft fills them through the public setters by matching
 * JSON names.
 */
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using Newtonsoft.Json;
using System;

namespace GarbeRen.Revit.Models
{
    public class ACCSettings
    {
        public ACCSettings()
        {

        }

        /// <summary>
        /// Returns a new instance read from disk and leaves this one unchanged. The path is the
        /// ACCAutoLoginExecutableLocation setting with every "AutoSigninACC.exe" replaced by
        /// "\accsettings.json"; a setting that lacks that name is read as it stands. Errors from
        /// reading or deserializing are not caught here.
        /// </summary>
        public ACCSettings LoadSettings()
        {
            string jsonFile = System.IO.File.ReadAllText(SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation").Replace("AutoSigninACC.exe", "\\accsettings.json"));
            ACCSettings settings = Newtonsoft.Json.JsonConvert.DeserializeObject<ACCSettings>(jsonFile);
            return settings;
        }

        /// <summary>
        /// TokenModel is kept apart from the AccessToken, RefreshToken, ExpiresIn and TokenType
        /// properties below; nothing in this class keeps the two in step.
        /// </summary>
        private TokenResponseModel _TokenModel;
        public TokenResponseModel TokenModel
        {
            get { return _TokenModel; }
            set
            {
                _TokenModel = value;
            }
        }

        private string _ACCUserName;
        public string ACCUserName
        {
            get { return _ACCUserName; }
            set
            {
                _ACCUserName = value;
            }
        }

        private string _ACCPassword;
        public string ACCPassword
        {
            get { return _ACCPassword; }
            set
            {
                _ACCPassword = value;
            }
        }

        private string _AccessToken;
        public string AccessToken
        {
            get { return _AccessToken; }
            set
            {
                _AccessToken = value;
            }
        }

        private string _RefreshToken;
        public string RefreshToken
        {
            get { return _RefreshToken; }
            set
            {
                _RefreshToken = value;
            }
        }

        private int _ExpiresIn;
        public int ExpiresIn
        {
            get { return _ExpiresIn; }
            set
            {
                _ExpiresIn = value;
            }
        }

        private string _TokenType;
        public string TokenType
        {
            get { return _TokenType; }
            set
            {
                _TokenType = value;
            }
        }

    }
}
