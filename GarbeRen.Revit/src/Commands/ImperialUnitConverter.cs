/*
 * Turns a user-typed length into a double. The text must first parse as a length under the
 * document's own unit settings, and only then is its leading number converted through
 * ConverterUnit. FormatHint supplies the prompt text and UnitType reports inches.
 */
using System;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Logging;

namespace GarbeRen.Revit.Commands
{
    public class ImperialUnitConverter : IUnitConverter
    {
        private const string FormatHintText = "Enter values in decimal inches without the inches symbol.";
        private const string ErrorMessageText = "Invalid input format. Please use a valid decimal inches";

        public string FormatHint
        {
            get
            {
                return FormatHintText;
            }
        }

        public ForgeTypeId UnitType
        {
            get
            {
                return UnitTypeId.Inches;
            }
        }

        public bool ConvertToInternalUnit(Autodesk.Revit.DB.Document doc, string input, ref double output, ref string msg)
        {
            bool flag;
            try
            {
                Logger.LogDebug(string.Format("{0}.{1}", "ImperialUnitConverter", nameof(ConvertToInternalUnit)), null);
                Units docUnits = doc.GetUnits();

                // TryParse checks the text against the document's Units for SpecTypeId.Length. On
                // failure the caller gets ErrorMessageText and false.
                bool parsedValue = UnitFormatUtils.TryParse(docUnits, SpecTypeId.Length, input, out output);
                if (!parsedValue)
                {
                    msg = ErrorMessageText;
                }
                else
                {
                    // On success the value parsed by TryParse is replaced: Val reads only the
                    // leading number of the text, so "12.5" gives 12.5, which ConverterUnit then
                    // converts.
                    output = ConverterUnit.FromDisplayToInchesDouble(
                        Microsoft.VisualBasic.Conversion.Val(input),
                        DisplayUnit.METRIC,
                        UnitType
                    );
                }

                flag = parsedValue;
            }
            catch (Exception ex)
            {
                // Any exception returns false with an empty msg, so callers get no error text in
                // that case.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                msg = string.Empty;
                flag = false;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return flag;
        }
    }
}
