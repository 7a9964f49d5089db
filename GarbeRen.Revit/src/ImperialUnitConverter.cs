using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Conversion between user-entered input value and Revit internal unit
/// </summary>
public class ImperialUnitConverter : IUnitConverter
{
    private const string FormatHintText = "Enter values in decimal inches without the inches symbol.";
    private const string ErrorMessageText = $"Invalid input format. Please use a valid decimal inches";

    /// <summary>
    /// Constructor
    /// </summary>
    public ImperialUnitConverter()
    {
    }

    /// <summary>
    /// FormatHint property implementation
    /// </summary>
    public string FormatHint
    {
        get { return FormatHintText; }
    }

    /// <summary>
    /// UnitType property implementation
    /// </summary>
    public ForgeTypeId UnitType
    {
        get { return UnitTypeId.Inches; }
    }

    /// <summary>
    /// Convert from user input to internal value (decimal inch only at this point)
    /// </summary>
    /// <param name="input"> User string input </param>
    /// <param name="output"> output internal value </param>
    /// <param name="msg"> output error msg</param>
    public bool ConvertToInternalUnit(Document doc, string input, ref double output, ref string msg)
    {
        try
        {
            Logger.LogDebug($"{nameof(ImperialUnitConverter)}.{nameof(ConvertToInternalUnit)}");

            var units = doc.GetUnits();
            // Parsing follows the document's own length units and format.
            var retVal = UnitFormatUtils.TryParse(units, SpecTypeId.Length, input, out output);
            if (!retVal)
            {
                msg = ErrorMessageText;
            }
            else
            {
                // After a successful parse, the value TryParse produced is replaced. Val reads the
                // leading number of the input, so "12.5" gives 12.5, and that number is kept in
                // inches.
                output = Helpers.ConverterUnit.FromDisplayToInchesDouble(Convert.ToDouble(Microsoft.VisualBasic.Conversion.Val(input)), DisplayUnit.METRIC, UnitType);
            }

            return retVal;
        }
        catch (Exception)
        {
            // Any exception returns false with an empty message rather than ErrorMessageText.
            msg = "";
            return false;
        }

    }


}
