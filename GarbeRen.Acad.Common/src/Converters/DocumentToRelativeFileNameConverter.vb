' WPF value converter that shows an AutoCAD Document as its path relative to the current project's
' file. Any exception during the cast or the path lookup is logged as a warning and displayed as
' an empty string.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Aec.Project.ProjectBaseServices
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging

Namespace Converters
    Public Class DocumentToRelativeFileNameConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                Dim doc As Document = DirectCast(value, Document)
                ' TrimEnd removes every trailing period from the relative path, so a result of "."
                ' or ".." becomes an empty string.
                Return Tools.GetRelativePath(doc.Name, Service.ProjectManager.CurrentProjectFileName.Path) _
                    .TrimEnd({"."c})
            Catch ex As Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                Return ""
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function

    End Class
End Namespace
