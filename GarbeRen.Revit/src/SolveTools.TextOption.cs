/*
 * Rewrites the text of text notes collected from the document. For each condition whose rule
 * holds, the note's text becomes the prefix, then either the replacement text or the current
 * trimmed text, then the suffix.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using OptionRule = GarbeRen.Common.OptionRule;

namespace GarbeRen.Revit;

/// <summary>
/// Solve methods for text options.
/// </summary>
public sealed partial class SolveTools
    {
        /// <summary>
        /// Text options.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The option selection List.</param>
        /// <param name="tos">The text options.</param>
        public static void SolveTextOptions(Document doc, List<OptSel> OptSels, List<TextOpt> tos)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTextOptions)}");

            foreach (var to in OptionTools.GetTextOptions(doc))
            {
                try
                {
                    if(!to.Elem.IsValidObject) continue;

                    // Matching conditions are applied in turn, and each one reads the text left by
                    // the one before. With prefix "A" twice and text "x", the result is "Ax" and
                    // then "AAx".
                    foreach (var toCond in to.Conditions)
                    {
                        // Check if Rule True.
                        if (OptionRule.SolveRule(OptSels, toCond.Rule))
                        {
                            // An element that is not a TextNote throws here, and the handler below
                            // ends work on that option.
                            TextNote tn = (TextNote)to.Elem;

                            string text = "";

                            if (!string.IsNullOrEmpty(toCond.Prefix)) text += toCond.Prefix;
                            if (toCond.ReplaceText) text += toCond.Text;
                            else
                            {
                                // Trim removes only the leading and trailing whitespace of the
                                // existing text.
                                text += tn.Text.Trim();
                            }

                            if (!string.IsNullOrEmpty(toCond.Suffix)) text += toCond.Suffix;

                            tn.Text = text;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The error is logged, and the loop continues with the next text option.
                    ProjectData.SetProjectError(ex);
                    Logger.LogError("SolveTextOptions", ex);
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
