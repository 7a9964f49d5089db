/*
 * Holds one option's editable state as WPF dependency properties and checks its abbreviation
 * through IDataErrorInfo. WPF binding calls the string indexer for each validated property. For
 * "Abbreviation", while CanUpdateGroup is true, the indexer runs four checks in order: empty,
 * spaces, invalid characters, and an existing match in the option file named by LspecFile. It
 * writes the outcome into AbbreviationError and AbbreviationErrorMessage and returns the same
 * message. Those two flags therefore change only when validation is queried, not when Abbreviation
 * is set. Error is always empty.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.ViewModels;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Option model whose abbreviation is checked through IDataErrorInfo, which also sets the error
    /// flag and message properties.
    /// </summary>
    public class PipelineOptionModel : DependencyObject, IDataErrorInfo
    {
        #region properties
        /// <summary>
        /// Registered without metadata, so each property has no change callback and starts at its
        /// type default: false for the bools and null for the model, group and selection
        /// references.
        /// </summary>
        public static DependencyProperty PipelineStructuralOptionModelProperty = DependencyProperty.Register("PipelineStructuralOptionModel", typeof(PipelineStructuralOptionModel), typeof(PipelineOptionModel));
        public static DependencyProperty IsExistingProperty = DependencyProperty.Register("IsExisting", typeof(bool), typeof(PipelineOptionModel));
        public static DependencyProperty IsUpdatedProperty = DependencyProperty.Register("IsUpdated", typeof(bool), typeof(PipelineOptionModel));
        /// <summary>
        /// Starts null until a caller assigns a collection; nothing in this class creates one.
        /// </summary>
        public static DependencyProperty OptionGroupsProperty = DependencyProperty.Register("OptionGroups", typeof(ObservableCollection<OptGroup>), typeof(PipelineOptionModel));
        public static DependencyProperty SelOptionGroupProperty = DependencyProperty.Register("SelOptionGroup", typeof(OptGroup), typeof(PipelineOptionModel));
        public static DependencyProperty IsUnalignedProperty = DependencyProperty.Register("IsUnaligned", typeof(bool), typeof(PipelineOptionModel));
        /// <summary>
        /// Like OptionGroups, this list and the selected item are plain storage with no default
        /// instance and no link between them here.
        /// </summary>
        public static DependencyProperty OptSelsProperty = DependencyProperty.Register("OptSels", typeof(ObservableCollection<OptSel>), typeof(PipelineOptionModel));
        public static DependencyProperty SelOptSelProperty = DependencyProperty.Register("SelOptSel", typeof(OptSel), typeof(PipelineOptionModel));
        /// <summary>
        /// Gates abbreviation validation: while this is false, the indexer reports no error for any
        /// abbreviation, even one containing spaces.
        /// </summary>
        public static DependencyProperty CanUpdateGroupProperty = DependencyProperty.Register("CanUpdateGroup", typeof(bool), typeof(PipelineOptionModel));
        public static DependencyProperty AbbreviationProperty = DependencyProperty.Register("Abbreviation", typeof(string), typeof(PipelineOptionModel));


        /// <summary>
        /// Passed unchanged to GarbeRenXml.GetOptSelByAbbr as the source for the
        /// duplicate-abbreviation lookup.
        /// </summary>
        public static readonly DependencyProperty LspecFileProperty =
            DependencyProperty.Register(nameof(LspecFile), typeof(string), typeof(PipelineOptionModel));


        /// <summary>
        /// Written only by the indexer getter; setting these from outside lasts until the next
        /// validation query overwrites them.
        /// </summary>
        public static readonly DependencyProperty AbbreviationErrorProperty = DependencyProperty.Register("AbbreviationError", typeof(bool), typeof(PipelineOptionModel));
        public static readonly DependencyProperty AbbreviationErrorMessageProperty = DependencyProperty.Register("AbbreviationErrorMessage", typeof(string), typeof(PipelineOptionModel));

        public PipelineStructuralOptionModel PipelineStructuralOptionModel
        {
            get { return (PipelineStructuralOptionModel)GetValue(PipelineStructuralOptionModelProperty); }
            set { SetValue(PipelineStructuralOptionModelProperty, value); }
        }

        public bool IsExisting
        {
            get { return (bool)GetValue(IsExistingProperty); }
            set { SetValue(IsExistingProperty, value); }
        }

        public bool IsUpdated
        {
            get { return (bool)GetValue(IsUpdatedProperty); }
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
            get { return (bool)GetValue(IsUnalignedProperty); }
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
            get { return (bool)GetValue(CanUpdateGroupProperty); }
            set { SetValue(CanUpdateGroupProperty, value); }
        }

        /// <summary>
        /// The setter stores any text, including spaces; checking happens only when the indexer is
        /// queried.
        /// </summary>
        public string Abbreviation
        {
            get { return (string)GetValue(AbbreviationProperty); }
            set { SetValue(AbbreviationProperty, value); }
        }

        public string LspecFile
        {
            get { return (string)GetValue(LspecFileProperty); }
            set { SetValue(LspecFileProperty, value); }
        }

        public bool AbbreviationError
        {
            get { return (bool)GetValue(AbbreviationErrorProperty); }
            set { SetValue(AbbreviationErrorProperty, value); }
        }

        public string AbbreviationErrorMessage
        {
            get { return (string)GetValue(AbbreviationErrorMessageProperty); }
            set { SetValue(AbbreviationErrorMessageProperty, value); }
        }
        #endregion

        /// <summary>
        /// Sets nothing, so every property keeps its registration default until assigned.
        /// </summary>
        public PipelineOptionModel()
        {}

        /// <summary>
        /// Validation only applies to "Abbreviation" while CanUpdateGroup is true; every other case
        /// clears the error state.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                // Because this getter writes AbbreviationError and AbbreviationErrorMessage, each
                // validation query updates those bound properties as well.
                if (columnName == "Abbreviation" && CanUpdateGroup)
                {
                    // Temporary selection carrying only the abbreviation, used as the lookup key
                    // for the duplicate check.
                    OptSel selOpt = new OptSel(false);
                    selOpt.Abbr = Abbreviation;

                    // An empty or null abbreviation counts as valid here.
                    if (string.IsNullOrEmpty(Abbreviation))
                    {
                        AbbreviationError = false;
                        AbbreviationErrorMessage = "";
                        return AbbreviationErrorMessage;
                    }
                    else if (Abbreviation.Contains(" "))
                    {
                        // Checked before Tools.IsValidName so a space gets its own message; for
                        // example, "A B" reports "Abbreviation cannot contain spaces." rather than
                        // the invalid-character message.
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation cannot contain spaces.";
                        return AbbreviationErrorMessage;
                    }
                    else if (!Tools.IsValidName(Abbreviation, false))
                    {
                        // Reached only for non-empty abbreviations without spaces that
                        // Tools.IsValidName, called with false, rejects.
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation contains invalid character(s).";
                        return AbbreviationErrorMessage;
                    }
                    else if (GarbeRenXml.GetOptSelByAbbr(this.LspecFile, selOpt, false) != null)
                    {
                        // A non-null result from the lookup means the abbreviation is already in
                        // use; the text is quoted in the message, for example "Abbreviation 'XY'
                        // already exists."
                        AbbreviationError = true;
                        AbbreviationErrorMessage = "Abbreviation '" + selOpt.Abbr + "' already exists.";
                        return AbbreviationErrorMessage;
                    }
                    else
                    {
                        // Passed all three checks, so the error flag and message are cleared.
                        AbbreviationError = false;
                        AbbreviationErrorMessage = "";
                        return AbbreviationErrorMessage;
                    }
                }
                else
                {
                    // Covers every column other than "Abbreviation", and "Abbreviation" while
                    // CanUpdateGroup is false; both leave the flag false and return an empty
                    // message.
                    AbbreviationError = false;
                    AbbreviationErrorMessage = "";
                    return AbbreviationErrorMessage;
                }
            }
        }

        /// <summary>
        /// No object-level error; only per-property validation is reported.
        /// </summary>
        public string Error
        {
            // A constant empty string, so a binding that reads Error never sees a failure;
            // problems surface only through the indexer and AbbreviationErrorMessage.
            get { return ""; }
        }
    }
}
