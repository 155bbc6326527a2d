/*
 * Holds an expression split into a reference name and a suffix, parsed from text that starts with
 * "=". It renders that expression as "=name", "$name" or "<$name$>", each followed by the suffix
 * where the property adds it. Value, description and validity lookups all go through the reference
 * manager singleton. The output properties treat a null or empty Reference as no reference.
 */
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;
using System;

namespace BelreVo.TaskPane.Lib
{
    public class ApwReferenceExpression : IReferenceExpression, ICloneable
    {
        private string Reference;
        private string Suffix;
        private string Description;

        /// <summary>
        /// All three parts are reset first, so nothing carries over from an earlier expression.
        /// Text without a leading "=" becomes the Suffix alone, so "abc" gives Reference "" and
        /// Suffix "abc". For "=" text, the splitter gets the rest after the "=", and Description is
        /// filled only when the manager finds a model.
        /// </summary>
        public void SetExpression(string s)
        {
            Reference = "";
            Suffix = "";
            Description = "";

            if (string.IsNullOrWhiteSpace(s))
            {
                return;
            }
            if (s.StartsWith("="))
            {
                ReferenceSplitter.ParseReferenceAndSuffix(s.Substring(1, s.Length - 1), ref Reference, ref Suffix);
                var refModel = _referenceManagerWrapper.Singleton.GetReference(Reference);
                if (refModel != null)
                {
                    Description = refModel.Description;
                }
            }
            else
            {
                Suffix = s;
                return;
            }
        }

        public bool IsReference
        {
            get { return !string.IsNullOrEmpty(ReferencePart); }
        }

        public string ReferenceValue
        {
            // Queried from the manager on every read rather than stored.
            get { return _referenceManagerWrapper.Singleton.GetReferenceValue(Reference); }
        }

        public string ReferencePart
        {
            get
            {
                if (string.IsNullOrEmpty(Reference))
                    return "";
                return Reference;
            }
        }

        public string ReferenceOutput
        {
            get
            {
                if (string.IsNullOrEmpty(Reference))
                    return "";
                return "$" + Reference;
            }
        }

        /// <summary>
        /// With Reference "X" and Suffix "+1", this gives "&lt;$X$&gt;+1"; with no reference, only
        /// the suffix is returned.
        /// </summary>
        public string EscapedExpression
        {
            get
            {
                string ret = "";
                if (!string.IsNullOrEmpty(Reference))
                {
                    ret += "<$" + Reference + "$>";
                }
                ret += Suffix;
                return ret;
            }
        }

        /// <summary>
        /// This rebuilds the "=" form that SetExpression parses, and Clone relies on that round
        /// trip.
        /// </summary>
        public string Expression
        {
            get
            {
                string ret = "";
                if (!string.IsNullOrEmpty(Reference))
                {
                    ret += "=" + Reference;
                }
                ret += Suffix;
                return ret;
            }
        }

        public string Display
        {
            get
            {
                if (string.IsNullOrEmpty(Reference))
                    return "";
                return Reference;
            }
        }

        public string ToolTip
        {
            get
            {
                var toUse = Expression;
                if (!string.IsNullOrWhiteSpace(Description))
                {
                    // The description goes on a second line only when it is not blank.
                    toUse += "\n" + Description;
                }
                return toUse;
            }
        }

        public string Key
        {
            // Joins the raw fields, so a null part adds nothing.
            get { return Reference + Suffix; }
        }

        public bool IsValid
        {
            // After a suffix-only expression, Reference is "" and that empty name is what gets
            // checked.
            get { return _referenceManagerWrapper.Singleton.IsReferenceName(Reference); }
        }

        public void ToggleForm()
        {}

        /// <summary>
        /// Leaves the instance unchanged. Only "=" text whose reference part is a known reference
        /// name counts as valid.
        /// </summary>
        public bool IsPotentialExpressionValid(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
            {
                return false;
            }
            if (s.StartsWith("="))
            {
                string r = null, sfx = null;
                ReferenceSplitter.ParseReferenceAndSuffix(s.Substring(1, s.Length - 1), ref r, ref sfx);
                return _referenceManagerWrapper.Singleton.IsReferenceName(r);
            }
            return false;
        }

        public bool IsReferenceValidCrossDocuments
        {
            get { return false; }
        }

        /// <summary>
        /// Copies by re-parsing Expression rather than copying fields, so Description is looked up
        /// again.
        /// </summary>
        public object Clone()
        {
            var clone = new ApwReferenceExpression();
            clone.SetExpression(Expression);
            return clone;
        }

        private readonly IReferenceManagerWrapper _referenceManagerWrapper = ReferenceManager.GetSingleton();
    }
}
