' WPF value converter that shows the name of an AcSmSubset COM object and falls back to an empty
' string for anything else.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
  Public Class SubsetToNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' Writes a trace line to the debug output on every conversion, which shows how often the
      ' binding re-evaluates.
      System.Diagnostics.Debug.WriteLine("I processed!")
      ' Nothing, or an object of any other type, gives "" instead of throwing. Only an AcSmSubset
      ' is cast and asked for its name.
      If Not value Is Nothing AndAlso TypeOf value Is ACSMCOMPONENTSLib.AcSmSubset Then
        'Only works if it came from SMgr not corrections
        Dim item = CType(value, ACSMCOMPONENTSLib.AcSmSubset)
        Return item.GetName
      Else
        Return ""
      End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing 'back
    End Function
  End Class
End Namespace
