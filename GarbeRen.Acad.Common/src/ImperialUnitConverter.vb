''' <summary>
''' Input settings for imperial entry. The class holds no state, so every instance returns the
''' same hint and unit type.
''' </summary>
Public Class ImperialUnitConverter
    Implements IUnitConverter

    Private Const FormatHintText As String = "Enter values in decimal inches without the inches symbol."
    Private Const ErrorMessageText As String = "Invalid input format. Please use a valid decimal inches"

    Public ReadOnly Property FormatHint As String Implements IUnitConverter.FormatHint
        Get
            Return FormatHintText
        End Get
    End Property

    Public ReadOnly Property UnitType As Autodesk.AutoCAD.DatabaseServices.Unit Implements IUnitConverter.UnitType
        Get
            Return Autodesk.AutoCAD.DatabaseServices.Unit.Feet
        End Get
    End Property
End Class
