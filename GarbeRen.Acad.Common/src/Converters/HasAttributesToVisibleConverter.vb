' Shows a UI element only when the bound BlockReference carries attributes. The reference is
' reopened read-only in a transaction on the working database, so its ObjectId must belong to that
' database. Any other value, including Nothing, collapses the element.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Converters
    Public Class HasAttributesToVisibleConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing AndAlso TypeOf value Is BlockReference Then
                ' Returning inside the Using block disposes the transaction without a commit.
                ' Nothing is changed, because the object is opened ForRead.
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Dim bRef As BlockReference = DirectCast(tr.GetObject(DirectCast(value, Entity).ObjectId, OpenMode.ForRead), BlockReference)
                    If bRef.AttributeCollection.Count > 0 Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                End Using
            Else
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
