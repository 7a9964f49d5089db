using System;
using System.Collections.Generic;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// OptRuleDao working on the garberen xml file.
    /// Implements IOptRuleDao.
    /// </summary>
    public class OptRuleDao : IOptRuleDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;
        readonly IOptSelDao optSelDao;
        readonly IOptGroupDao optGroupDao;
        readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// Constructor requires a non-null garberensXmlPath, optSelDao, optGroupDao and garbeRenXmlService.
        /// </summary>
        /// <param name="garberensXmlPath"></param>
        public OptRuleDao(string garberensXmlPath, IOptSelDao optSelDao, IOptGroupDao optGroupDao, IGarbeRenXmlService garbeRenXmlService)
        {
            garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            this.optSelDao = optSelDao ?? throw new ArgumentNullException("optSelDao", "OptSelDao cannot be null.");
            this.optGroupDao = optGroupDao ?? throw new ArgumentNullException("optGroupDao", "OptGroupDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Converts a rule into a readable string
        /// </summary>
        /// <param name="Parts">list of RulePartDto</param>
        /// <returns></returns>
        public string GetRuleString(IList<RulePartDto> Parts)
        {
            // Joins the display texts with single spaces; for example, parts "(", "A", "OR", "B",
            // ")" give "( A OR B )".
            string rulestr = "";
            int i = 1;

            foreach (RulePartDto rpart in Parts)
            {
                if (i > 1) rulestr += " ";
                rulestr += rpart.DisplayText;
                i++;
            }

            return rulestr;
        }

        /// <summary>
        /// Uses xdoc to check if the components in a rule exist.
        /// </summary>
        /// <param name="xdoc"></param>
        /// <param name="rule"></param>
        /// <returns></returns>
        public OptRuleDto GetOptRule(XDocument xdoc, string rule)
        {
            OptRuleDto optRuleDto = new OptRuleDto();
            if (!string.IsNullOrEmpty(rule))
            {
                rule = rule.Trim();
                // Splitting on an empty char array splits on whitespace; empty entries from
                // consecutive spaces are dropped.
                string[] tokens = rule.Split(Array.Empty<char>(), StringSplitOptions.RemoveEmptyEntries);
                foreach (string token in tokens)
                {
                    RulePartDto rulePartDto = new RulePartDto();

                    // and and or are matched ignoring case and always shown in uppercase.
                    if (token.Equals("and", StringComparison.OrdinalIgnoreCase) || token.Equals("or", StringComparison.OrdinalIgnoreCase))
                    {
                        // operator
                        rulePartDto.PartType = OptRuleType.Operator;
                        // AND, OR and display as uppercase
                        if (token.Equals("and", StringComparison.OrdinalIgnoreCase)) rulePartDto.DisplayText = "AND";
                        else if (token.Equals("or", StringComparison.OrdinalIgnoreCase)) rulePartDto.DisplayText = "OR";
                    }
                    else if (token.Equals("not", StringComparison.OrdinalIgnoreCase) || token == "!")
                    {
                        // negation operator
                        rulePartDto.PartType = OptRuleType.Negation;
                        rulePartDto.DisplayText = "NOT";
                    }
                    else if (token == "(")
                    {
                        // open paren
                        rulePartDto.PartType = OptRuleType.OpenParen;
                        rulePartDto.DisplayText = "(";
                    }
                    else if (token == ")")
                    {
                        // close paren
                        rulePartDto.PartType = OptRuleType.CloseParen;
                        rulePartDto.DisplayText = ")";
                    }
                    else if (
                        token.Equals("always", StringComparison.OrdinalIgnoreCase) ||
                        token.Equals("never", StringComparison.OrdinalIgnoreCase) ||
                        token.Equals("mirror", StringComparison.OrdinalIgnoreCase)
                    )
                    {
                        // fixed keyword OptSels, not looked up;
                        // they are put into uppercase here.
                        rulePartDto.PartType = OptRuleType.OptSel;
                        // Keyword parts carry a new OptSelDto with the uppercase keyword and are
                        // never checked against the document.
                        rulePartDto.OptSel = new OptSelDto(token.ToUpperInvariant());
                        rulePartDto.DisplayText = token.ToUpperInvariant();
                    }
                    else
                    {
                        // possible optsel
                        rulePartDto.PartType = OptRuleType.OptSel;
                        // must see what group or optsel it is
                        // first see if the rule part is an optsel
                        OptSelDto optsel = optSelDao.GetOptSel(xdoc, new OptSelDto(token));
                        if (optsel == null)
                        {
                            // not an optsel, look to see if it's a group
                            OptGroupDto optgroup = optGroupDao.GetOptGroupByCode(xdoc, token, true);
                            // An unknown token is kept as typed rather than rejected, so parsing
                            // never fails; callers must check validity elsewhere.
                            if (optgroup == null)
                            {
                                // set to unknown
                                rulePartDto.OptSel = new OptSelDto(token);
                                rulePartDto.DisplayText = token;
                            }
                            else
                            {
                                // For a group, the stored code replaces the typed token, so the
                                // display follows the code as stored in the file.
                                rulePartDto.OptSel = new OptSelDto(optgroup.Code);
                                rulePartDto.DisplayText = optgroup.Code;
                            }
                        }
                        else
                        {
                            rulePartDto.OptSel = optsel;
                            rulePartDto.DisplayText = optsel.Code;
                        }
                    }

                    optRuleDto.Parts.Add(rulePartDto);
                }
            }

            // A null or empty rule gives an OptRuleDto with no parts.
            return optRuleDto;
        }
    }
}
