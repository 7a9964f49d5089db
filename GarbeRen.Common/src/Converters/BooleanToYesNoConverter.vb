' Displays a Boolean as the text Yes or No and reads such text back into a Boolean for two-way
' bindings.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class BooleanToYesNoConverter
    Implements IValueConverter

    ' Convert boolean to "Yes" or "No"
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            Return If(CBool(value), "Yes", "No")
        End If
        ' Nothing or any non-Boolean value shows as No, which converts back to False.
        Return "No"
    End Function

    ' Convert "Yes" or "No" back to boolean
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is String Then
            ' Matching ignores case, so yes or YES give True; any other text, such as Y, gives
            ' False.
            Return String.Equals(value.ToString(), "Yes", StringComparison.OrdinalIgnoreCase)
        End If
        Return False
    End Function
End Class
End Namespace
