namespace Pipeline.Shared.DataTypes.DTO
{
    /// <summary>
    /// The data transfer objects of the shared types. PipelineShell's comparison helpers import
    /// this namespace; a namespace exists in an assembly only through a type, hence this class.
    /// </summary>
    internal static class NamespaceDoc
    {
    }
}
