/*
 * Holds the state of a pipeline option entry for a WPF form and validates its abbreviation through
 * IDataErrorInfo. The indexer holds the only logic. When asked about Abbreviation while
 * CanUpdateGroup is true, it checks in order for an empty value, spaces, a failing
 * Tools.IsValidName result, and an existing entry found by GarbeRenXml.GetOptSelByAbbr in
 * LspecFile. Each path writes AbbreviationError and AbbreviationErrorMessage as well as returning
 * the message, so those properties always reflect the last check. LspecFile needs a value before
 * validation runs, because the duplicate lookup reads it.
 */
using ZENRERO.Revit.PipelineAPI;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class PipelineOptionModel : DependencyObject, IDataErrorInfo
    {
        public static DependencyProperty PipelineStructuralOptionModelProperty = DependencyProperty.Register("PipelineStructuralOptionModel", typeof(PipelineStructuralOptionModel), typeof(PipelineOptionModel));

        public static DependencyProperty IsExistingProperty = DependencyProperty.Register("IsExisting", typeof(bool), typeof(PipelineOptionModel));

        public static DependencyProperty IsUpdatedProperty = DependencyProperty.Register("IsUpdated", typeof(bool), typeof(PipelineOptionModel));

        public static DependencyProperty OptionGroupsProperty = DependencyProperty.Register("OptionGroups", typeof(ObservableCollection<OptGroup>), typeof(PipelineOptionModel));

        public static DependencyProperty SelOptionGroupProperty = DependencyProperty.Register("SelOptionGroup", typeof(OptGroup), typeof(PipelineOptionModel));

        public static DependencyProperty IsUnalignedProperty = DependencyProperty.Register("IsUnaligned", typeof(bool), typeof(PipelineOptionModel));

        public static DependencyProperty OptSelsProperty = DependencyProperty.Register("OptSels", typeof(ObservableCollection<OptSel>), typeof(PipelineOptionModel));

        public static DependencyProperty SelOptSelProperty = DependencyProperty.Register("SelOptSel", typeof(OptSel), typeof(PipelineOptionModel));

        public static DependencyProperty CanUpdateGroupProperty = DependencyProperty.Register("CanUpdateGroup", typeof(bool), typeof(PipelineOptionModel));

        public static DependencyProperty AbbreviationProperty = DependencyProperty.Register("Abbreviation", typeof(string), typeof(PipelineOptionModel));

        public static readonly DependencyProperty LspecFileProperty =
            DependencyProperty.Register("LspecFile", typeof(string), typeof(PipelineOptionModel));

        public static readonly DependencyProperty AbbreviationErrorProperty =
            DependencyProperty.Register("AbbreviationError", typeof(bool), typeof(PipelineOptionModel));

        public static readonly DependencyProperty AbbreviationErrorMessageProperty =
            DependencyProperty.Register("AbbreviationErrorMessage", typeof(string), typeof(PipelineOptionModel));

        public PipelineStructuralOptionModel PipelineStructuralOptionModel
        {
            get { return (PipelineStructuralOptionModel)GetValue(PipelineStructuralOptionModelProperty); }
            set { SetValue(PipelineStructuralOptionModelProperty, value); }
        }

        public bool IsExisting
        {
            get { return Conversions.ToBoolean(GetValue(IsExistingProperty)); }
            set { SetValue(IsExistingProperty, value); }
        }

        public bool IsUpdated
        {
            get { return Conversions.ToBoolean(GetValue(IsUpdatedProperty)); }
            set { SetValue(IsUpdatedProperty, value); }
        }

        public ObservableCollection<OptGroup> OptionGroups
        {
            get { return (ObservableCollection<OptGroup>)GetValue(OptionGroupsProperty); }
            set { SetValue(OptionGroupsProperty, value); }
        }

        public OptGroup SelOptionGroup
        {
            get { return (OptGroup)GetValue(SelOptionGroupProperty); }
            set { SetValue(SelOptionGroupProperty, value); }
        }

        public bool IsUnaligned
        {
            get { return Conversions.ToBoolean(GetValue(IsUnalignedProperty)); }
            set { SetValue(IsUnalignedProperty, value); }
        }

        public ObservableCollection<OptSel> OptSels
        {
            get { return (ObservableCollection<OptSel>)GetValue(OptSelsProperty); }
            set { SetValue(OptSelsProperty, value); }
        }

        public OptSel SelOptSel
        {
            get { return (OptSel)GetValue(SelOptSelProperty); }
            set { SetValue(SelOptSelProperty, value); }
        }

        public bool CanUpdateGroup
        {
            get { return Conversions.ToBoolean(GetValue(CanUpdateGroupProperty)); }
            set { SetValue(CanUpdateGroupProperty, value); }
        }

        public string Abbreviation
        {
            get { return Conversions.ToString(GetValue(AbbreviationProperty)); }
            set { SetValue(AbbreviationProperty, value); }
        }

        public string LspecFile
        {
            get { return Conversions.ToString(GetValue(LspecFileProperty)); }
            set { SetValue(LspecFileProperty, value); }
        }

        public bool AbbreviationError
        {
            get { return Conversions.ToBoolean(GetValue(AbbreviationErrorProperty)); }
            set { SetValue(AbbreviationErrorProperty, value); }
        }

        public string AbbreviationErrorMessage
        {
            get { return Conversions.ToString(GetValue(AbbreviationErrorMessageProperty)); }
            set { SetValue(AbbreviationErrorMessageProperty, value); }
        }

        /// <summary>
        /// Sets nothing, so OptionGroups, OptSels and the other reference-typed properties stay
        /// null until a caller assigns them.
        /// </summary>
        public PipelineOptionModel()
        {

        }

        /// <summary>
        /// WPF asks this indexer for a property's error when a binding has ValidatesOnDataErrors
        /// set, and an empty string means valid. The getter has side effects: every call overwrites
        /// the two error properties.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                // Binary comparison, so only the exact name "Abbreviation" is checked. When
                // CanUpdateGroup is false, no check runs and any earlier error is cleared.
                if (Operators.CompareString(columnName, "Abbreviation", false) == 0 &&
                    CanUpdateGroup)
                {
                    // This OptSel only carries the abbreviation, as the key for the duplicate
                    // lookup below and for its message.
                    var optSel = new OptSel(false);
                    optSel.Abbr = Abbreviation;
                    // Visual Basic string comparison treats a null Abbreviation as equal to the
                    // empty string. A null or empty value is therefore reported as valid and never
                    // reaches the Contains call.
                    if (Operators.CompareString(Abbreviation, "", false) == 0)
                    {
                        AbbreviationError = false;
                        AbbreviationErrorMessage = "";
                        return AbbreviationErrorMessage;
                    }

                    // Only the plain space character is caught here; for example, "AB C" fails
                    // with this message. Other whitespace goes on to the IsValidName check.
                    if (Abbreviation.Contains(" "))
                    {
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation cannot contain spaces.";
                        return AbbreviationErrorMessage;
                    }
                    if (!Tools.IsValidName(Abbreviation, false))
                    {
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation contains invalid character(s).";
                        return AbbreviationErrorMessage;
                    }
                    // The lookup runs against LspecFile on every call. For example, if ABC is
                    // already stored there, the message becomes "Abbreviation 'ABC' already
                    // exists."
                    if (GarbeRenXml.GetOptSelByAbbr(LspecFile, optSel, false) is not null)
                    {
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation '" + optSel.Abbr + "' already exists.";
                        return AbbreviationErrorMessage;
                    }
                    AbbreviationError = false;
                    AbbreviationErrorMessage = "";
                    return AbbreviationErrorMessage;
                }
                // Also reached for any other column name, so validating another bound property
                // clears an abbreviation error set earlier.
                AbbreviationError = false;
                AbbreviationErrorMessage = "";
                return AbbreviationErrorMessage;
            }
        }

        /// <summary>
        /// Always empty, so no object-level error is reported and all validation goes through the
        /// indexer.
        /// </summary>
        public string Error
        {
            get { return ""; }
        }
    }
}
