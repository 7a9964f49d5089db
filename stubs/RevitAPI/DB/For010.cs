// Stand-in for the Revit API (RevitAPI.dll): the types only the UI library's files (010) name, in
// their converters between public objects and host proxies. The add-in (013) uses none of them;
// they hold nothing. Also a marker type in each namespace that 013 or 010 imports but takes nothing
// from (a namespace exists only through a type).
namespace Autodesk.Revit
{
    public enum FabricationExportType { Default }
    public enum FabricationReportType { Default }
}

namespace Autodesk.Revit.DB
{
    public enum ConnectorDomainType { Undefined, DomainHvac, DomainElectrical, DomainPiping, DomainCableTrayConduit }
    public enum ConnectorProfileType { Invalid, Round, Rectangular, Oval }
    public enum ExternalResourceUIBrowseResultType { Success, Failure, NoData }
    public enum SectionType { Body, Head }

    /// <summary>
    /// ExternalResourceLoadData and the other classes and interfaces down to TableView declare no
    /// members here, so none of the Revit members exist on them, such as Rectangle's Left, Top,
    /// Right and Bottom.
    /// </summary>
    public class ExternalResourceLoadData { }
    public class ScheduleField { }
    public class Rectangle { }
    public class FabricationItemFile { }
    public class FabricationServiceButton { }
    public interface ICustomFieldProperties { }
    public class PointCloudType : ElementType { }
    public class PointCloudInstance : Element { }
    public class TableView : View { }
}

namespace Autodesk.Revit.DB.ExternalService
{
    public interface IExternalServer { }
}

namespace Autodesk.Revit.DB.Fabrication
{
    public class FabricationPartSizeMap { }
}

namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctFittingAndAccessoryData { }
}

namespace Autodesk.Revit.DB.Plumbing
{
    public class PipeFittingAndAccessoryData { }
}

namespace Autodesk.Revit.Exceptions
{
    /// <summary>Where in the host an exception was raised (file, line, function).</summary>
    public class FunctionId
    {
        public FunctionId(string file, int line, string function) { File = file; Line = line; Function = function; }
        public string File { get; }
        public int Line { get; }
        public string Function { get; }
    }

    public class ArgumentNullException : ArgumentException
    {
        public ArgumentNullException(string paramName) : base("The argument is null.", paramName) { }
        internal ArgumentNullException(FunctionId id, string paramName) : this(paramName) { }
        internal ArgumentNullException(FunctionId id, string message, string paramName) : base(message, paramName) { }
    }

    public class InternalException : ApplicationException
    {
        public InternalException(string message) : base(message) { }
        internal InternalException(FunctionId id, string message) : base(message) { }
    }

    public partial class ArgumentException
    {
        internal ArgumentException(FunctionId id, string message, string paramName) : this(message, paramName) { }
    }

    public partial class ApplicationException
    {
        internal ApplicationException(FunctionId id, string message) : this(message) { }
    }

    public partial class InvalidOperationException
    {
        internal InvalidOperationException(FunctionId id, string message) : this(message) { }
    }
}

namespace Autodesk.Revit.DB.Structure { internal static class NamespaceMarker { } }
namespace Autodesk.Revit.DB.Analysis { internal static class NamespaceMarker { } }
namespace Autodesk.Revit.DB.Visual { internal static class NamespaceMarker { } }
namespace Autodesk.Revit.DB.PointClouds { internal static class NamespaceMarker { } }
namespace Autodesk.Revit.Utility { internal static class NamespaceMarker { } }
namespace Autodesk.Revit.Macros { internal static class NamespaceMarker { } }
