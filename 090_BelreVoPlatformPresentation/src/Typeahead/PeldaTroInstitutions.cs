/*
 * Result item types for the typeahead list, each holding values fixed by its constructor plus the
 * Category exposed by the base type. Every constructor stores the category it is given. Every type
 * builds StringRepresentation by joining two of its values with a single tab and leaving the rest
 * out. The six PeldaTro types share one shape and differ only by type. YieldCurves replaces null
 * arguments with empty strings, while TulletRates stores whatever it receives.
 */
using System;

namespace BelreVo.Platform.Presentation.Typeahead
{
    /// <summary>
    /// Typeahead result for the institutions category. Name and Path feed the display string, while
    /// CAccess and Id are carried for callers and never appear in it.
    /// </summary>
    public class PeldaTroInstitutions : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        /// <summary>
        /// Category is set on the inherited member first, then the four values. None is checked, so
        /// nulls are stored as given.
        /// </summary>
        public PeldaTroInstitutions(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        /// <summary>
        /// Name, a tab, then Path: Name "Alpha" and Path "A/B" give "Alpha", a tab, "A/B".
        /// String.Format prints a null argument as empty, so a null Name gives just the tab
        /// followed by "A/B".
        /// </summary>
        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions, for the products category. If the field order or the tab
    /// separator changes here, it should change in every sibling class too.
    /// </summary>
    public class PeldaTroProducts : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        /// <summary>
        /// Argument order matches PeldaTroInstitutions: name, path, cAccess, id, category. Every
        /// argument is a string, so swapping path and cAccess at a call site would still compile.
        /// </summary>
        public PeldaTroProducts(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions, for the rankings category.
    /// </summary>
    public class PeldaTroRankings : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        public PeldaTroRankings(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions. Only the type and the Category it carries tell it apart
    /// from its siblings.
    /// </summary>
    public class PeldaTroScreenAsiaFunds : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        public PeldaTroScreenAsiaFunds(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions. Only the type and the Category it carries tell it apart
    /// from its siblings.
    /// </summary>
    public class PeldaTroScreenIntlFunds : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        public PeldaTroScreenIntlFunds(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions. Only the type and the Category it carries tell it apart
    /// from its siblings.
    /// </summary>
    public class PeldaTroScreenSepAccts : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        public PeldaTroScreenSepAccts(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same shape as PeldaTroInstitutions. Only the type and the Category it carries tell it apart
    /// from its siblings.
    /// </summary>
    public class PeldaTroScreenUSFunds : TypeaheadDataSetItem
    {
        public string Name
        {
            get;
            private set;
        }

        public string Path
        {
            get;
            private set;
        }

        public string CAccess
        {
            get;
            private set;
        }

        public string Id
        {
            get;
            private set;
        }

        public PeldaTroScreenUSFunds(string name, string path, string cAccess, string id, string category)
        {
            this.Category = category;
            this.Name = name;
            this.Path = path;
            this.CAccess = cAccess;
            this.Id = id;
        }

        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Yield curve result. Ticker, synonyms and name live in readonly fields behind getter-only
    /// properties, so an instance never changes after construction.
    /// </summary>
    public class YieldCurves : TypeaheadDataSetItem
    {
        public YieldCurves(string ticker, string synonyms, string name, string category)
        {
            // Each null argument becomes string.Empty, so Ticker, Synonyms and Name never return
            // null. The category is stored as given.
            _ticker = ticker != null ? ticker : string.Empty;
            _name = name != null ? name : string.Empty;
            _synonyms = synonyms != null ? synonyms : string.Empty;
            this.Category = category;
        }

        public string Ticker
        {
            get { return _ticker; }
        }

        public string Synonyms
        {
            get { return _synonyms; }
        }

        public String Name
        {
            get { return _name; }
        }

        private readonly string _ticker;
        private readonly string _synonyms;
        private readonly string _name;

        /// <summary>
        /// Ticker, a tab, then Name; Synonyms are kept but not shown. Ticker "T1" and Name "Curve"
        /// give "T1", a tab, "Curve". With both arguments null, the constructor's substitution
        /// leaves just the tab.
        /// </summary>
        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", _ticker, _name); }
        }

        /// <summary>
        /// Returns the same text as StringRepresentation, so anything that displays the item
        /// through ToString shows the ticker and the name.
        /// </summary>
        public override string ToString()
        {
            return StringRepresentation;
        }
    }

    /// <summary>
    /// Rates result with id, name and type, stored in readonly fields and never changed after
    /// construction.
    /// </summary>
    public class TulletRates : TypeaheadDataSetItem
    {
        /// <summary>
        /// Unlike YieldCurves, arguments are kept as they come, so Id, Name and Type may return
        /// null.
        /// </summary>
        public TulletRates(string id, string name, string type, string category)
        {
            _id = id;
            _name = name;
            _type = type;
            this.Category = category;
        }

        public string Id
        {
            get { return _id; }
        }

        public String Name
        {
            get { return _name; }
        }

        public string Type
        {
            get { return _type; }
        }

        private readonly string _id;
        private readonly string _name;
        private readonly string _type;

        /// <summary>
        /// Id, a tab, then Name; Type is left out. A null Id or Name prints as empty under
        /// String.Format.
        /// </summary>
        public override string StringRepresentation
        {
            get { return String.Format("{0}\t{1}", _id, _name); }
        }
    }
}
