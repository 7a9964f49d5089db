/*
 * Stores and restores per-user interface selections and settings in one XML file, keyed by
 * Environment.UserName on User elements under a UserSelections element below the document root.
 * Every save method runs the same sequence through the injected XML service:
 * CreateNewFileIfDontExist, a ValRootElem check that ends the call when it returns false, GetXdoc,
 * find or append this user's User element, find or append the setting element, overwrite its text
 * or children, then SaveXdoc. Every get method returns an empty list or false when the check fails
 * or the user or element is missing. Option selections and option packages are stored by code or
 * name only and are resolved back into full objects through the injected DAOs on read.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Media;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// This class is used to abstract the persistence of user data
    /// </summary>
    public class UserDataDao : IUserDataDao, IDataAccessObject
    {
        /// <summary>
        /// Path of the per-user XML file. Every read and write goes to it, getDatabaseIdentifier
        /// returns it, and GetUserOptSels derives the catalogue path from it.
        /// </summary>
        private readonly string garberenUserXmlPath;
        /// <summary>
        /// Used only by GetUserOptSels, to turn each stored selection code back into a full
        /// OptSelDto.
        /// </summary>
        private readonly IOptSelDao optSelDao;
        /// <summary>
        /// Used only by GetUserOptPacks, to resolve each stored package name into a full
        /// OptPackageDto.
        /// </summary>
        private readonly IOptPackageDao optPackDao;
        /// <summary>
        /// Performs all file access for this class: file creation, the root element check, loading
        /// and saving the XDocument.
        /// </summary>
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// Constructor with dependencies
        /// </summary>
        /// <param name="garberenUserXmlPath">the path to a (GARBERENS) xml files structured in GARBERENS.xsd, cannot be null!</param>
        /// <param name="optSetDao">IOptSelDao service to get OptSels</param>
        public UserDataDao(string garberenUserXmlPath, IOptSelDao optSetDao, IOptPackageDao optPackDao, IGarbeRenXmlService garbeRenXmlService)
        {
            // Each dependency is checked here, so later methods use the fields without null
            // checks. A null argument throws ArgumentNullException naming that parameter.
            this.garberenUserXmlPath = garberenUserXmlPath ?? throw new ArgumentNullException("garberenUserXmlPath", "GarberensXmlPath cannot be null.");

            // The parameter is named optSetDao but is stored in optSelDao and used as the
            // IOptSelDao that resolves selections.
            optSelDao = optSetDao ?? throw new ArgumentNullException("optSetDao", "OptSelDao cannot be null.");
            this.optPackDao = optPackDao ?? throw new ArgumentNullException("optPackDao", "OptPackDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }

        #region general

        /// <summary>
        /// This function should return a persistent identifier of the database
        /// For files this will return the unc path of the file
        /// </summary>
        /// <returns></returns>
        public string getDatabaseIdentifier()
        {
            // The identifier is the constructor path as given, with no conversion, so two
            // instances built with the same string report the same identifier.
            return garberenUserXmlPath;
        }

        /// <summary>
        /// This function saves any optsel in the userXml File
        /// </summary>
        /// <param name="OptSels">the OptSels that should be saved</param>
        public void SaveUserOptSels(IList<OptSelDto> OptSels)
        {
            // Null is rejected before the XML service is called at all.
            if (OptSels == null)
            {
                throw new ArgumentNullException("OptSels", "OptSels cannot be null.");
            }
            // The name of the user running the process selects the User element. All users share
            // one file and are told apart only by this value.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // Save methods pass true as the last argument and get methods pass false. When the
            // check returns false, the selection is dropped without saving and without an error.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            // The document is edited in memory, touching only this user's OptSels element, and
            // written back by the single SaveXdoc call at the end. Other User elements and this
            // user's other settings stay in the document.
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            // UserSelections must exist under the root at this point. This method has no null
            // check of its own before the next lookup.
            XElement userSels = xDoc.Root.Element("UserSelections");
            // The comparison is ordinal and case-sensitive, so "JDoe" and "jdoe" get separate User
            // elements. A User without a Name attribute yields null and never matches.
            var newXUserEl = userSels.Elements("User").Where(xelem => xelem.Attribute("Name")?.Value == userName);
            XElement XUser = null;
            // When several User elements carry the same name, only the first is updated. A new one
            // is appended only when none matches, so repeated saves do not add duplicate users.
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                userSels.Add(XUser);
            }
            // The OptSels container is created on the first save and added after the User
            // element's existing children, which are left in place.
            XElement optSels = XUser.Element("OptSels");
            if (optSels == null) {
                optSels = new XElement("OptSels");
                XUser.Add(optSels);
            }
            //delete all elements
            optSels.RemoveAll();
            //append elements
            foreach (OptSelDto Sel in OptSels) {
                // Only the code is stored, one OptSel element per selection, in input order. An
                // empty list leaves an empty OptSels element. For codes A and B the result is an
                // OptSels element holding two OptSel children with texts A and B.
                optSels.Add(new XElement("OptSel", Sel.Code));
            }
            //save data
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the last optsel of each ocp that was saved in the userXml File
        /// </summary>
        /// <returns>optsel list</returns>
        public IList<OptSelDto> GetUserOptSels()
        {
            // Starts empty and is returned as is when the check fails, the user is absent or the
            // user has no OptSels element.
            List<OptSelDto> OptSels = [];
            string UserName = Environment.UserName;
            // Derives the catalogue path from the per-user file path. For example,
            // "...\garberen-jdoe.xml" becomes "...\garberen.xml" when the current user is jdoe. If
            // the path does not contain "garberen-<user>.xml", Replace leaves it unchanged, and
            // lookups then run against the user file itself.
            string garbeRenXmlPath = garberenUserXmlPath.Replace("garberen-" + UserName + ".xml", "garberen.xml");
            // The selection codes are read from the user file. The derived catalogue path is used
            // only for resolving them.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false)) {
                XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
                XElement eUs = xDoc.Root.Element("UserSelections");
                // Same ordinal, case-sensitive match as the save. Only the first matching User is
                // read.
                var User = eUs.Elements("User").Where(xelem => xelem.Attribute("Name")?.Value == UserName);
                if (User.Any()) {
                    var eUser = User.First();
                    var ocs = eUser.Element("OptSels");
                    if (ocs != null) {
                        // Every child element is read whatever its name, and its text is taken as
                        // a selection code.
                        foreach (var ocp in ocs.Elements()) {
                            // A DTO holding only the code is built as the lookup key for the
                            // catalogue.
                            var optColPtrSel = new OptSelDto(ocp.Value);
                            // The full selection is looked up in the catalogue file derived above,
                            // not in the user file.
                            var optionColumnPart = optSelDao.GetOptSel(garbeRenXmlPath, optColPtrSel);
                            // Codes the DAO does not resolve are skipped without error. If the
                            // file holds A, B and C and the DAO returns null for B, the result is
                            // A and C, in file order.
                            if (optionColumnPart != null) {
                                OptSels.Add(optionColumnPart);
                            }
                        }
                    }
                }
            }
            return OptSels;
        }

        /// <summary>
        /// This function returns the last OptSets of each family that was saved in the userXml File
        /// </summary>
        /// <returns></returns>
        public IList<OptSetDto> GetUserOptSetSels() => GetUserOptSetSelsByElementName("OptSetSels");

        /// <summary>
        /// This function saves a selection of optsets in the userXml File
        /// </summary>
        public void SaveUserOptSetSels(IList<OptSetDto> optSets) => SaveUserOptSetSelsByElementName(optSets, "OptSetSels");

        /// <summary>
        /// This function returns the last QC OptSets selected in garbeRen
        /// </summary>
        public IList<OptSetDto> GetUserQcOptSetSels() => GetUserOptSetSelsByElementName("QcOptSetSels");

        /// <summary>
        /// This function saves the last QC OptSets selected in garbeRen
        /// </summary>
        public void SaveUserQcOptSetSels(IList<OptSetDto> optSets) => SaveUserOptSetSelsByElementName(optSets, "QcOptSetSels");

        /// <summary>
        /// Shared reader for the normal and QC option-set lists. They differ only in the container
        /// element name, OptSetSels or QcOptSetSels, under the same User element.
        /// </summary>
        private IList<OptSetDto> GetUserOptSetSelsByElementName(string elementName)
        {
            List<OptSetDto> OptSetSels = [];
            string userName = Environment.UserName;
            // A false check returns the empty list without loading the document.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false)
            {
                return OptSetSels;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement userSels = xDoc.Root.Element("UserSelections");
            // Casting a missing attribute to string gives null, so User elements without a Name
            // never match. The comparison is ordinal and case-sensitive, the same as in the
            // writer.
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            if (userElems.Any())
            {
                var userElem = userElems.First();
                // elementName picks which list is read. A user who has saved one list but not the
                // other gets an empty result for the missing one.
                var optSetSels = userElem.Element(elementName);
                if (optSetSels != null)
                {
                    foreach (var optSet in optSetSels.Elements())
                    {
                        // Option sets are not resolved through a DAO. Only the stored code is
                        // restored, with an empty string as the second constructor argument, so
                        // callers get code-only DTOs for every stored entry.
                        OptSetSels.Add(new OptSetDto(optSet.Value, ""));
                    }
                }
            }
            return OptSetSels;
        }

        /// <summary>
        /// Shared writer behind SaveUserOptSetSels and SaveUserQcOptSetSels. The two lists sit side
        /// by side under one User element, and saving one leaves the other untouched.
        /// </summary>
        private void SaveUserOptSetSelsByElementName(IList<OptSetDto> optSets, string elementName)
        {
            // Null is rejected before the XML service is called.
            if (optSets == null)
            {
                throw new ArgumentNullException("optSets", "OptSets cannot be null.");
            }
            string userName = Environment.UserName;
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // When the check returns false, the list is dropped without saving.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement userSels = xDoc.Root.Element("UserSelections");
            // An explicit ordinal comparison, equivalent to the == comparisons used by the
            // readers, so reader and writer find the same User element.
            var newXUserEl = userSels.Elements("User").Where(xelem => string.Equals(xelem.Attribute("Name")?.Value, userName, StringComparison.Ordinal));
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                userSels.Add(XUser);
            }
            // The container named by elementName is created on first save, so a user may have only
            // one of the two lists.
            XElement optSetSels = XUser.Element(elementName);
            if (optSetSels == null)
            {
                optSetSels = new XElement(elementName);
                XUser.Add(optSetSels);
            }
            // RemoveAll clears the container's child nodes and attributes, so the new list
            // replaces the old one instead of extending it.
            optSetSels.RemoveAll();
            foreach (OptSetDto Set in optSets)
            {
                // Each set is stored by its Code alone as an OptSet element. No other DTO data is
                // written.
                optSetSels.Add(new XElement("OptSet", Set.Code));
            }
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function saves any solversettings (e.g. ColorOptSel, HideOptLys) in the userXml File
        /// </summary>
        /// <param name="name">name of setting as element name</param>
        /// <param name="value">value of setting</param>
        public void SaveUserSolveSetting(string name, string value)
        {
            // Saves one free-form string setting per element name, so it can hold settings that
            // have no dedicated method.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // When the check returns false, the setting is not saved.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement userSels = xDoc.Root.Element("UserSelections");
            var newXUserEl = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                userSels.Add(XUser);
            }
            // The setting name becomes the element name directly, so it must be a valid XML name:
            // "Color Sel", with a space, makes the XName conversion throw XmlException. It shares
            // the User element with the fixed-name settings, so a name such as Mirror reads and
            // writes that same element.
            XElement eH = XUser.Element(name);
            if (eH == null)
            {
                eH = new XElement(name);
                XUser.Add(eH);
            }
            // The element's previous text is replaced. value must be non-null, since ToString is
            // called on it.
            eH.Value = value.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }


        /// <summary>
        /// This function returns a solving setting saved in the userXml File
        /// </summary>
        /// <param name="name">name of element containing (checked/not checked) state</param>
        /// <returns>true == if element (checked/unchecked) is checked</returns>
        public bool GetUserSolveSetting(string name)
        {
            // Defaults to false, which is also the result for a failed check, a missing user or a
            // missing element.
            bool set = false;
            string userName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false)
            {
                return set;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement userSels = xDoc.Root.Element("UserSelections");
            var User = userSels.Elements("User").Where(xelem => xelem.Attribute("Name").Value == userName);
            // Only the first matching User is consulted.
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element(name);
                // Only the text "true", in any letter case, counts as set. A stored "True" reads
                // as true, while "1", "yes" or an empty element read as false. Any string saved
                // through SaveUserSolveSetting is judged by this test.
                if (eH != null) if (eH.Value.ToLower() == "true") set = true;
            }
            return set;
        }

        /// <summary>
        /// This function saves any optpacks in the userXml File
        /// </summary>
        /// <param name="OptPacks">optpacks</param>
        public void SaveUserOptPacks(IList<OptPackageDto> OptPacks)
        {
            // Same find-or-create sequence as the other saves, writing an OptPacks element under
            // this user.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // When the check returns false, the packages are not saved.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // The OptPacks container is created on first save and cleared on every later save.
            XElement eH = XUser.Element("OptPacks");
            if (eH == null) {
                eH = new XElement("OptPacks");
                XUser.Add(eH);
            }
            //delete all elements
            eH.RemoveAll();
            //append elements
            foreach (OptPackageDto OptPack in OptPacks) {
                // Only the package Name is written. IsDefault, Color and the other fields are not
                // stored; on read, the whole package comes back from optPackDao.
                eH.Add(new XElement("OptPack", OptPack.Name));
            }
            //save data
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the optpacks that were saved in the userXml File
        /// </summary>
        /// <returns>optpack list</returns>
        public IList<OptPackageDto> GetUserOptPacks()
        {
            // Same path derivation as in GetUserOptSels: "garberen-<user>.xml" is replaced by
            // "garberen.xml". This path is not passed to GetOptPackageByName below.
            string garbeRenXmlPath = garberenUserXmlPath.Replace("garberen-" + Environment.UserName + ".xml", "garberen.xml");
            // Returned empty when the check fails, the user is absent or no OptPacks element
            // exists.
            List<OptPackageDto> OptPacks = [];
            string UserName = Environment.UserName;
            // A false check returns before the document is loaded.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return OptPacks;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                var ePacks = eUser.Element("OptPacks");
                if (ePacks != null) {
                    // Every child of OptPacks is read whatever its name, and its text is taken as
                    // the package name.
                    foreach (var ePack in ePacks.Elements()) {
                        // A probe DTO carrying only the stored name, with IsDefault false and a
                        // new colour DTO, serves as the lookup key for the package DAO.
                        OptPackageDto opt = new()
                        {
                            Name = ePack.Value,
                            IsDefault = false,
                            Color = new SolidColorBrushModelDto()
                        };
                        // The object returned by the DAO, not the probe, is added to the result.
                        var _optPack = optPackDao.GetOptPackageByName(opt);
                        // Names for which the DAO returns null are skipped without error, so the
                        // result can be shorter than the stored list but keeps file order.
                        if (_optPack != null) OptPacks.Add(_optPack);
                    }
                }
            }
            return OptPacks;
        }

        /// <summary>
        /// This function saves any mirror selections (mirror of 3DPreview) in the userXml File
        /// </summary>
        /// <param name="Mirror">mirror?</param>
        public void SaveUserMirrorSel(bool Mirror)
        {
            // Each boolean setting has its own fixed element directly under User. This one is
            // Mirror.
            string UserName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // When the check returns false, the flag is not saved.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            XElement XUser = null;
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", UserName));
                eUs.Add(XUser);
            }
            // The Mirror element is created on first save and reused afterwards, so the user keeps
            // a single Mirror value.
            XElement eH = XUser.Element("Mirror");
            if (eH == null) {
                eH = new XElement("Mirror");
                XUser.Add(eH);
            }
            // bool.ToString writes "True" or "False". GetUserMirrorSel lower-cases before
            // comparing, so both values round-trip.
            eH.Value = Mirror.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved mirror selection
        /// </summary>
        /// <returns>true == mirrored</returns>
        public bool GetUserMirrorSel()
        {
            // Defaults to false for a failed check, a missing user or a missing Mirror element.
            bool Mirror = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return Mirror;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("Mirror");
                // A stored "False", an empty element or any text other than "true" in some casing
                // all read as false.
                if (eH != null) if (eH.Value.ToLower() == "true") Mirror = true;
            }
            return Mirror;
        }

        /// <summary>
        /// This function saves any scopebox 3d preview selections in the userXml File
        /// </summary>
        /// <param name="ScopeBoxPreview3DOnly">have 3d preview stuff displayed only if on 3d view?</param>
        public void SaveUserScopeBoxPreview3DOnlySel(bool ScopeBoxPreview3DOnly)
        {
            // Stores the ScopeBoxPreview3DOnly flag with the same find-or-create sequence as the
            // other boolean settings.
            string UserName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            XElement XUser = null;
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", UserName));
                eUs.Add(XUser);
            }
            // This flag has its own element, separate from the Active, Selected and AllPlans
            // flags, so the four scope box flags are saved and read independently.
            XElement eH = XUser.Element("ScopeBoxPreview3DOnly");
            if (eH == null) {
                eH = new XElement("ScopeBoxPreview3DOnly");
                XUser.Add(eH);
            }
            // Written as "True" or "False" and compared case-insensitively on read.
            eH.Value = ScopeBoxPreview3DOnly.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved 3d scopebox selection
        /// </summary>
        /// <returns>true == 3d preview displayed only on 3dview</returns>
        public bool GetUserScopeBoxPreview3DOnlySel()
        {
            // Defaults to false when the file check fails or nothing was saved for this user.
            bool ScopeBoxPreview3DOnly = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return ScopeBoxPreview3DOnly;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("ScopeBoxPreview3DOnly");
                // Only text equal to "true", ignoring case, turns the flag on.
                if (eH != null) if (eH.Value.ToLower() == "true") ScopeBoxPreview3DOnly = true;
            }
            return ScopeBoxPreview3DOnly;
        }

        /// <summary>
        /// This function saves any user-definied scopebox 3d preview selections (crop mode) in the userXml File
        /// </summary>
        /// <param name="ScopeBoxPreview3DActive">scopebox 3d preview crop mode active?</param>
        public void SaveUserScopeBoxPreview3DActiveSel(bool ScopeBoxPreview3DActive)
        {
            // Stores the crop mode flag under ScopeBoxPreview3DActive for the current user.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // The element is created on first save and overwritten afterwards, leaving the other
            // scope box flags untouched.
            XElement eH = XUser.Element("ScopeBoxPreview3DActive");
            if (eH == null)
            {
                eH = new XElement("ScopeBoxPreview3DActive");
                XUser.Add(eH);
            }
            // Written as "True" or "False", matching the case-insensitive test in the getter.
            eH.Value = ScopeBoxPreview3DActive.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }


        /// <summary>
        /// This function returns the saved 3d scopebox user-definied selection
        /// </summary>
        /// <returns>true == scopebox 3d preview crop mode active</returns>
        public bool GetUserScopeBoxPreview3DActiveSel()
        {
            // Defaults to false when the check fails or no value was saved.
            bool ScopeBoxPreview3DActive = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return ScopeBoxPreview3DActive;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("ScopeBoxPreview3DActive");
                // Any stored text other than "true", ignoring case, reads as false.
                if (eH != null) if (eH.Value.ToLower() == "true") ScopeBoxPreview3DActive = true;
            }
            return ScopeBoxPreview3DActive;
        }

        /// <summary>
        /// This function saves any user-definied scopebox 3d preview (selected) in the userXml File
        /// </summary>
        /// <param name="ScopeBoxPreview3DSelected">scopebox 3d preview crop mode?</param>
        public void SaveUserScopeBoxPreview3DSelectedSel(bool ScopeBoxPreview3DSelected)
        {
            // Stores the ScopeBoxPreview3DSelected flag with the same sequence as the other
            // boolean settings.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // Own element for this flag, so saving it does not change ScopeBoxPreview3DActive or
            // the other flags.
            XElement eH = XUser.Element("ScopeBoxPreview3DSelected");
            if (eH == null)
            {
                eH = new XElement("ScopeBoxPreview3DSelected");
                XUser.Add(eH);
            }
            // Written as "True" or "False".
            eH.Value = ScopeBoxPreview3DSelected.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }


        /// <summary>
        /// This function returns the saved 3d scopebox user-definied, (selected) selection
        /// </summary>
        /// <returns>true == scopebox 3d preview crop mode active</returns>
        public bool GetUserScopeBoxPreview3DSelectedSel()
        {
            // Defaults to false for a failed check, a missing user or a missing element.
            bool ScopeBoxPreview3DSelected = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return ScopeBoxPreview3DSelected;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("ScopeBoxPreview3DSelected");
                // "TRUE", "True" and "true" all read as true. Anything else reads as false.
                if (eH != null) if (eH.Value.ToLower() == "true") ScopeBoxPreview3DSelected = true;
            }
            return ScopeBoxPreview3DSelected;
        }

        /// <summary>
        /// This function saves any user-definied scopebox 3d preview (for all plans) in the userXml File
        /// </summary>
        /// <param name="ScopeBoxPreview3DAllPlans">scopebox 3d preview crop mode?</param>
        public void SaveUserScopeBoxPreview3DAllPlansSel(bool ScopeBoxPreview3DAllPlans)
        {
            // Stores the ScopeBoxPreview3DAllPlans flag for the current user.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // Own element for this flag, independent of the other three scope box flags.
            XElement eH = XUser.Element("ScopeBoxPreview3DAllPlans");
            if (eH == null)
            {
                eH = new XElement("ScopeBoxPreview3DAllPlans");
                XUser.Add(eH);
            }
            // Written as "True" or "False" and read back case-insensitively.
            eH.Value = ScopeBoxPreview3DAllPlans.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }


        /// <summary>
        /// This function returns the saved 3d scopebox user-definied, (all plans) selection
        /// </summary>
        /// <returns>true == scopebox 3d preview crop mode for all plans active</returns>
        public bool GetUserScopeBoxPreview3DAllPlansSel()
        {
            // Defaults to false when the check fails or nothing was saved.
            bool ScopeBoxPreview3DAllPlans = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return ScopeBoxPreview3DAllPlans;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("ScopeBoxPreview3DAllPlans");
                // Only "true", ignoring case, turns the flag on.
                if (eH != null) if (eH.Value.ToLower() == "true") ScopeBoxPreview3DAllPlans = true;
            }
            return ScopeBoxPreview3DAllPlans;
        }

        /// <summary>
        /// This function saves any ShowProgression selections in the userXml File
        /// </summary>
        /// <param name="ShowProgression">ShowProgression?</param>
        public void SaveUserShowProgressionSel(bool ShowProgression)
        {
            // Stores the ShowProgression flag with the same find-or-create sequence.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // The ShowProgression element is created on first save and reused afterwards.
            XElement eH = XUser.Element("ShowProgression");
            if (eH == null) {
                eH = new XElement("ShowProgression");
                XUser.Add(eH);
            }
            // Written as "True" or "False".
            eH.Value = ShowProgression.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved ShowProgression selection
        /// </summary>
        /// <returns>true == ShowProgression</returns>
        public bool GetUserShowProgressionSel()
        {
            // Defaults to false for a failed check, a missing user or a missing element.
            bool ShowProgression = false;
            string userName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return ShowProgression;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("ShowProgression");
                // Any text other than "true", ignoring case, reads as false.
                if (eH != null) if (eH.Value.ToLower() == "true") ShowProgression = true;
            }
            return ShowProgression;
        }

        /// <summary>
        /// This function saves any Preview selections in the userXml File
        /// </summary>
        /// <param name="Preview">Preview?</param>
        public void SaveUserPreviewSel(bool Preview)
        {
            // Stores the Preview flag for the current user.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any()) {
                XUser = newXUserEl.First();
            } else {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // The Preview element is created on first save and its text replaced on later saves.
            XElement eH = XUser.Element("Preview");
            if (eH == null) {
                eH = new XElement("Preview");
                XUser.Add(eH);
            }
            // Written as "True" or "False", matching the getter's lower-cased comparison.
            eH.Value = Preview.ToString();
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved Preview selection
        /// </summary>
        /// <returns>true == Preview</returns>
        public bool GetUserPreviewSel()
        {
            // Defaults to false when the check fails or no value was saved.
            bool Preview = false;
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return Preview;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                XElement eH = eUser.Element("Preview");
                // Only "true", ignoring case, turns the flag on.
                if (eH != null) if (eH.Value.ToLower() == "true") Preview = true;
            }
            return Preview;
        }

        /// <summary>
        /// This function saves any file selections in the userXml File
        /// </summary>
        public void SaveUserFileSels(IList<string> FileSels)
        {
            // Stores a plain string list, one FileSel element per entry, with no lookup on read.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            // When the check returns false, the list is not saved.
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var newXUserEl = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement XUser = null;
            if (newXUserEl.Any())
            {
                XUser = newXUserEl.First();
            }
            else
            {
                XUser = new XElement("User");
                XUser.Add(new XAttribute("Name", userName));
                eUs.Add(XUser);
            }
            // The FileSels container is created on first save and cleared on each later save.
            XElement eH = XUser.Element("FileSels");
            if (eH == null)
            {
                eH = new XElement("FileSels");
                XUser.Add(eH);
            }
            // Clearing first makes the stored list match the input exactly. An empty input leaves
            // an empty container.
            eH.RemoveAll();
            // Entries are written in input order, and duplicates are kept as given.
            foreach (string id in FileSels)
            {
                // The string becomes element text, not markup, so a path containing < or & is kept
                // as text rather than parsed.
                eH.Add(new XElement("FileSel", id));
            }
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved file selection
        /// </summary>
        /// <returns>file list</returns>
        public IList<string> GetUserFileSels()
        {
            // Returned empty when the check fails, the user is absent or no FileSels element
            // exists.
            List<string> FileSels = [];
            string UserName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false) return FileSels;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            XElement eUs = xDoc.Root.Element("UserSelections");
            var User = eUs.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == UserName);
            if (User.Any()) {
                var eUser = User.First();
                var eH = eUser.Element("FileSels");
                // Every child is read whatever its name and returned with its text, in document
                // order. Nothing is resolved or de-duplicated.
                if (eH != null) foreach (var el in eH.Elements()) {
                        FileSels.Add(el.Value);
                    }
            }
            return FileSels;
        }

        /// <summary>
        /// This function saves any OptSet File selections in the userXml File
        /// </summary>
        public void SaveUserOptSetFileSels(IList<string> FileSels)
        {
            // Stores a second string list, separate from SaveUserFileSels.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // If the loaded document has no UserSelections element, the save ends without writing.
            if (userSels == null)
                return;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement userElem = null;
            if (userElems.Any())
            {
                userElem = userElems.First();
            }
            else
            {
                userElem = new XElement("User");
                userElem.Add(new XAttribute("Name", userName));
                userSels.Add(userElem);
            }
            // Uses the same child name FileSel as SaveUserFileSels, but under the separate
            // OptSetFileSels container, so the two file lists never mix.
            var optSetFileSels = userElem.Element("OptSetFileSels");
            if (optSetFileSels == null)
            {
                optSetFileSels = new XElement("OptSetFileSels");
                userElem.Add(optSetFileSels);
            }
            // Clearing first makes the stored list match the input exactly.
            optSetFileSels.RemoveAll();
            foreach (string id in FileSels)
            {
                optSetFileSels.Add(new XElement("FileSel", id));
            }
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved OptSet file selection
        /// </summary>
        /// <returns>file list</returns>
        public IList<string> GetUserOptSetFileSels()
        {
            // Returned empty for a failed check, a missing UserSelections or User element, or a
            // missing OptSetFileSels element.
            List<string> FileSels = [];
            string userName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false)
                return FileSels;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // A document without UserSelections yields the empty list instead of a null
            // dereference.
            if (userSels == null)
                return FileSels;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            if (userElems.Any())
            {
                var userElem = userElems.First();
                // Only OptSetFileSels is read here. Entries saved by SaveUserFileSels are not
                // included.
                var optSetFileSels = userElem.Element("OptSetFileSels");
                if (optSetFileSels != null)
                    foreach (var el in optSetFileSels.Elements())
                    {
                        FileSels.Add(el.Value);
                    }
            }
            return FileSels;
        }

        /// <summary>
        /// This function saves any solveView selections in the userXml File
        /// </summary>
        public void SaveUserSolveViewSels(IList<string> SolveViews)
        {
            // Stores the solve view list, one SolveView element per entry.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // If the loaded document has no UserSelections element, the save ends without writing.
            if (userSels == null)
                return;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement userElem = null;
            if (userElems.Any())
            {
                userElem = userElems.First();
            }
            else
            {
                userElem = new XElement("User");
                userElem.Add(new XAttribute("Name", userName));
                userSels.Add(userElem);
            }
            // The SolveViewSels container is created on first save and reused afterwards.
            var solveViewSels = userElem.Element("SolveViewSels");
            if (solveViewSels == null)
            {
                solveViewSels = new XElement("SolveViewSels");
                userElem.Add(solveViewSels);
            }
            // Clearing first replaces the previous list instead of adding to it.
            solveViewSels.RemoveAll();
            foreach (string id in SolveViews)
            {
                // Entries are written as element text in input order, duplicates included.
                solveViewSels.Add(new XElement("SolveView", id));
            }
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved SolveView selection
        /// </summary>
        /// <returns>solveview list</returns>
        public IList<string> GetUserSolveViewSels()
        {
            // Returned empty when any level of the path down to SolveViewSels is missing.
            List<string> SolveViews = [];
            string userName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false)
                return SolveViews;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // A document without UserSelections yields the empty list.
            if (userSels == null)
                return SolveViews;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            if (userElems.Any())
            {
                var userElem = userElems.First();
                var solveViewSels = userElem.Element("SolveViewSels");
                // Every child is read whatever its name, in document order.
                if (solveViewSels != null)
                    foreach (var el in solveViewSels.Elements())
                    {
                        SolveViews.Add(el.Value);
                    }
            }
            return SolveViews;
        }

        /// <summary>
        /// This function saves any export view selections in the userXml File
        /// </summary>
        public void SaveUserOptSetExportViewSels(IList<string> ExportViews)
        {
            // Stores the export view list, one ExportView element per entry.
            string userName = Environment.UserName;
            //check that file, RootElem and published element exists, create if not
            garbeRenXmlService.CreateNewFileIfDontExist(garberenUserXmlPath);
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", true) == false)
            {
                return;
            }
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // If the loaded document has no UserSelections element, the save ends without writing.
            if (userSels == null)
                return;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            XElement userElem = null;
            if (userElems.Any())
            {
                userElem = userElems.First();
            }
            else
            {
                userElem = new XElement("User");
                userElem.Add(new XAttribute("Name", userName));
                userSels.Add(userElem);
            }
            // The OptSetExportViewSels container is created on first save and reused afterwards.
            var exportViewSels = userElem.Element("OptSetExportViewSels");
            if (exportViewSels == null)
            {
                exportViewSels = new XElement("OptSetExportViewSels");
                userElem.Add(exportViewSels);
            }
            // Clearing first makes the stored list match the input exactly. An empty input leaves
            // an empty container.
            exportViewSels.RemoveAll();
            foreach (string id in ExportViews)
            {
                // Entries are written as element text in input order, duplicates included.
                exportViewSels.Add(new XElement("ExportView", id));
            }
            garbeRenXmlService.SaveXdoc(xDoc, garberenUserXmlPath, false);
        }

        /// <summary>
        /// This function returns the saved export selection
        /// </summary>
        /// <returns>views list</returns>
        public IList<string> GetUserOptSetExportViewSels()
        {
            // Returned empty when any level of the path down to OptSetExportViewSels is missing.
            List<string> ExportViews = [];
            string userName = Environment.UserName;
            if (garbeRenXmlService.ValRootElem(garberenUserXmlPath, "UserSelections", false) == false)
                return ExportViews;
            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenUserXmlPath);
            var userSels = xDoc.Root.Element("UserSelections");
            // A document without UserSelections yields the empty list.
            if (userSels == null)
                return ExportViews;
            var userElems = userSels.Elements("User").Where(xelem => (string)xelem.Attribute("Name") == userName);
            if (userElems.Any())
            {
                var userElem = userElems.First();
                var exportViewSels = userElem.Element("OptSetExportViewSels");
                // Every child is read whatever its name and returned in document order with its
                // text.
                if (exportViewSels != null)
                    foreach (var el in exportViewSels.Elements())
                    {
                        ExportViews.Add(el.Value);
                    }
            }
            return ExportViews;
        }
        #endregion general
    }
}
