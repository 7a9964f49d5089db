/*
 * Reads and changes the solve routines and project files kept in a GarbeRen XML file whose path
 * each call receives. Every call builds a fresh DAO bound to that path and to one XML service,
 * which is created on first use and then kept in a static field on GarbeRenXml so later calls
 * share it. Domain objects are mapped to DTOs on the way in and back to domain objects on the way
 * out. Each call first logs its own name at debug level.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The solve routines and project files listed in a project's garberen.xml, through the
    /// DataIsolation DAOs bound to the file given.
    /// </summary>
    public static partial class SettingTools
    {
        private static IGarbeRenXmlService XmlService()
        {
            // The service is built only while the shared field is still null, so these defaults
            // apply to the first creation only. A service already stored there is reused as it is.
            if (GarbeRenXml.garbeRenXmlService == null)
                GarbeRenXml.garbeRenXmlService = new GarbeRenXmlService(GarbeRenDefaults.CenterLabelMaxObjectExtents, GarbeRenDefaults.GroupLabelsMaxObjectDistance);
            return GarbeRenXml.garbeRenXmlService;
        }

        #region Solve routines
        public static List<RevitSolveRoutine> GetSolveRoutines(string lspecfile)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(GetSolveRoutines)}");
            var mapper = new RevitSolveRoutineMapper();
            // Each DTO the DAO returns is mapped to a domain routine, and the result is copied
            // into a new list for the caller.
            return new RevitSolveRoutineDao(lspecfile, XmlService()).GetSolveRoutines().Select(mapper.MapToDomain).ToList();
        }

        public static void AddSolveRoutine(string lspecfile, RevitSolveRoutine sr)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(AddSolveRoutine)}");
            new RevitSolveRoutineDao(lspecfile, XmlService()).AddSolveRoutine(new RevitSolveRoutineMapper().MapToDto(sr));
        }

        /// <summary>Replaces the routine whose GUID is id.</summary>
        public static void EditSolveRoutine(string lspecfile, RevitSolveRoutine sr, string id)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(EditSolveRoutine)}");
            new RevitSolveRoutineDao(lspecfile, XmlService()).EditSolveRoutine(new RevitSolveRoutineMapper().MapToDto(sr), id);
        }

        public static void DeleteSolveRoutine(string lspecfile, RevitSolveRoutine sr)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(DeleteSolveRoutine)}");
            // Delete passes the whole mapped routine rather than an id, so how the stored entry is
            // matched is left to the DAO.
            new RevitSolveRoutineDao(lspecfile, XmlService()).DeleteSolveRoutine(new RevitSolveRoutineMapper().MapToDto(sr));
        }
        #endregion

        #region Project files
        public static void AddProjectFile(string lspecfile, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(AddProjectFile)}");
            new RevitProjectFileDao(lspecfile, XmlService()).AddProjectFile(new RevitProjectFileMapper().MapToDto(rpf));
        }

        /// <summary>Replaces the project file whose GUID is id.</summary>
        public static void EditProjectFile(string lspecfile, RevitProjectFile rpf, string id)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(EditProjectFile)}");
            new RevitProjectFileDao(lspecfile, XmlService()).EditProjectFile(new RevitProjectFileMapper().MapToDto(rpf), id);
        }

        public static void DeleteProjectFile(string lspecfile, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(DeleteProjectFile)}");
            new RevitProjectFileDao(lspecfile, XmlService()).DeleteProjectFile(new RevitProjectFileMapper().MapToDto(rpf));
        }
        #endregion
    }
}
