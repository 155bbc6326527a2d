
/*
 * Defines the records that each hold one typeahead suggestion for one data set, every one deriving
 * from TypeaheadDataSetItem. Every class follows the same pattern: its constructor copies each
 * argument unchanged into a property with a private setter and also assigns the inherited
 * Category. Its StringRepresentation override then builds a key from two of those properties
 * joined by a tab. OwnershipHoldersDataSet is the exception and returns one property as it is.
 * Nothing here validates, trims or parses input, so values, including null, are stored as given.
 * Because nearly every parameter is a string, callers must keep the declared argument order, since
 * a swap still compiles.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    /// <summary>
    /// Holds five advisor fields plus the inherited Category. The private setters mean only this
    /// class can assign them, and it does so only in its constructor, so the values are fixed once
    /// the object is built.
    /// </summary>
    public class MergerStatAcquirerFinancialAdvisor : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string AdvisorID { get; private set; }
        /// <summary>
        /// Supplies the second half of the key built by StringRepresentation, so changing what is
        /// passed here changes every key this type produces.
        /// </summary>
        public string AdvisorCompUID { get; private set; }
        /// <summary>
        /// Stored for readers of the object but not used in StringRepresentation, so it has no
        /// effect on the key.
        /// </summary>
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        /// <summary>
        /// Copies each argument straight into its property and sets Category. All six parameters
        /// are strings, so passing advisorName where advisorFullName belongs compiles and silently
        /// stores them swapped.
        /// </summary>
        public MergerStatAcquirerFinancialAdvisor(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            AdvisorID = advisorID;
            AdvisorCompUID = advisorCompUID;
            AdvisorUltimateParent = advisorUltimateParent;
            AdvisorName = advisorName;
            AdvisorFullName = advisorFullName;
            Category = category;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Joins AdvisorID and AdvisorCompUID with a tab character: AdvisorID "101" and
            // AdvisorCompUID "C7" give "101\tC7". string.Format writes a null argument as an empty
            // string, so a null AdvisorID gives "\tC7" rather than throwing.
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorCompUID); }
        }
    }

    /// <summary>
    /// Has the same five fields, constructor shape and key format as
    /// MergerStatAcquirerFinancialAdvisor, but is a separate type, so only the concrete type or
    /// Category tells the two apart.
    /// </summary>
    public class MergerStatAcquirerLegalAdvisor : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string AdvisorID { get; private set; }
        public string AdvisorCompUID { get; private set; }
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        /// <summary>
        /// Assigns the six string arguments positionally, with category last. Reordering the
        /// parameters here would change every call site without a compile error.
        /// </summary>
        public MergerStatAcquirerLegalAdvisor(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            AdvisorID = advisorID;
            AdvisorCompUID = advisorCompUID;
            AdvisorUltimateParent = advisorUltimateParent;
            AdvisorName = advisorName;
            AdvisorFullName = advisorFullName;
            Category = category;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Builds the same tab-joined AdvisorID and AdvisorCompUID key as the other advisor
            // types. Items of different advisor types with equal IDs therefore give equal strings,
            // and only Category or the type separates them.
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorCompUID); }
        }
    }

    /// <summary>
    /// Despite the different name, stores exactly the same Advisor-prefixed fields and builds the
    /// same key as the advisor classes around it.
    /// </summary>
    public class MergerStatTargetAccountant : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string AdvisorID { get; private set; }
        public string AdvisorCompUID { get; private set; }
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        /// <summary>
        /// Same positional copy as the other advisor constructors: ID, CompUID, ultimate parent,
        /// short name, full name, then category.
        /// </summary>
        public MergerStatTargetAccountant(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            AdvisorID = advisorID;
            AdvisorCompUID = advisorCompUID;
            AdvisorUltimateParent = advisorUltimateParent;
            AdvisorName = advisorName;
            AdvisorFullName = advisorFullName;
            Category = category;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Key example: AdvisorID "5" and AdvisorCompUID "" give "5\t", because an empty second
            // field still leaves the tab in place.
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorCompUID); }
        }
    }

    /// <summary>
    /// Another record with the advisor shape. The names and ultimate parent ride along for display
    /// or filtering elsewhere and do not enter the key.
    /// </summary>
    public class MergerStatTargetFinancialAdvisor : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string AdvisorID { get; private set; }
        public string AdvisorCompUID { get; private set; }
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        /// <summary>
        /// Takes the advisor fields in the same order as its sibling classes, so a caller can build
        /// any of them from one row shape.
        /// </summary>
        public MergerStatTargetFinancialAdvisor(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            AdvisorID = advisorID;
            AdvisorCompUID = advisorCompUID;
            AdvisorUltimateParent = advisorUltimateParent;
            AdvisorName = advisorName;
            AdvisorFullName = advisorFullName;
            Category = category;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Tab-joins AdvisorID and AdvisorCompUID, so the key holds two identifiers and no
            // name.
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorCompUID); }
        }
    }

    /// <summary>
    /// Last of the advisor-shaped records, identical in fields and key to the four above it.
    /// </summary>
    public class MergerStatTargetLegalAdvisor : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string AdvisorID { get; private set; }
        public string AdvisorCompUID { get; private set; }
        public string AdvisorUltimateParent { get; private set; }
        public string AdvisorName { get; private set; }
        public string AdvisorFullName { get; private set; }

        /// <summary>
        /// Copies its arguments unchanged. An empty or null advisorID is stored as given, since
        /// nothing here checks it.
        /// </summary>
        public MergerStatTargetLegalAdvisor(string advisorID, string advisorCompUID, string advisorUltimateParent, string advisorName, string advisorFullName, string category)
        {
            AdvisorID = advisorID;
            AdvisorCompUID = advisorCompUID;
            AdvisorUltimateParent = advisorUltimateParent;
            AdvisorName = advisorName;
            AdvisorFullName = advisorFullName;
            Category = category;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Joins AdvisorID and AdvisorCompUID with a tab, so a null in either slot becomes an
            // empty segment.
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorCompUID); }
        }
    }

    /// <summary>
    /// Holds one deal suggestion with six text fields. AnnounceDate and RankValue are kept as
    /// strings and never parsed here, so any date or number format the caller passes is stored as
    /// it is.
    /// </summary>
    public class MergerStatDeal : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string DealID { get; private set; }
        public string DealIDDisplay { get; private set; }
        public string AnnounceDate { get; private set; }
        public string TargetName { get; private set; }
        public string AcquirerName { get; private set; }
        public string RankValue { get; private set; }

        /// <summary>
        /// Seven string parameters in the order: deal ID, display ID, announce date, target,
        /// acquirer, rank value, category. Callers must keep this order, since a swap of any two
        /// still compiles.
        /// </summary>
        public MergerStatDeal(string dealID, string dealIDDIsplay, string announceDate, string targetName, string acquirerName, string rankValue, string category)
        {
            DealID = dealID;
            DealIDDisplay = dealIDDIsplay;
            AnnounceDate = announceDate;
            TargetName = targetName;
            AcquirerName = acquirerName;
            RankValue = rankValue;
            Category = category;
        }

        public override string StringRepresentation
        {
            // Keys the deal by its two identifiers: DealID "D1" with DealIDDisplay "1-A" gives
            // "D1\t1-A". TargetName, AcquirerName, AnnounceDate and RankValue are not part of the
            // key.
            get { return string.Format("{0}\t{1}", DealID, DealIDDisplay); }
        }
    }

    /// <summary>
    /// Holds three text fields plus Category, and its key pairs Tickreg with Name.
    /// </summary>
    public class MF : TypeaheadDataSetItem
    {
        public string Tickreg { get; private set; }
        public string Name { get; private set; }
        public string MfType { get; private set; }
        
        /// <summary>
        /// Assigns Tickreg, Name, MfType and Category from the arguments in that order, with no
        /// checks.
        /// </summary>
        public MF(string tickreg, string name, string mfType, string category)
        {
            Tickreg = tickreg;
            Name = name;
            MfType = mfType;
            Category = category;
        }

        public override string StringRepresentation
        {
            // Tickreg "AB" and Name "Alpha" give "AB\tAlpha". MfType is stored but left out of the
            // key, so two items differing only in MfType give the same string.
            get { return string.Format("{0}\t{1}", Tickreg, Name); }
        }
    }

    /// <summary>
    /// Stores one row of a code hierarchy as code and name pairs at five levels, from
    /// NaicsUSIndustry through NaicsSector, plus a long description and a cross-reference. Each
    /// value is a separate string, and nothing checks that a code matches its name or that the
    /// levels agree.
    /// </summary>
    public class NaicsIndustryDataSet : TypeaheadDataSetItem
    {
        public string NaicsUSIndustryCode { get; private set; }
        public string NaicsUSIndustry { get; private set; }
        public string NaicsIndustryCode { get; private set; }
        public string NaicsIndustry { get; private set; }
        public string NaicsIndustryGroupCode { get; private set; }
        public string NaicsIndustryGroup { get; private set; }
        public string NaicsSubSectorCode { get; private set; }
        public string NaicsSubSector { get; private set; }
        public string NaicsSectorCode { get; private set; }
        public string NaicsSector { get; private set; }
        public string NaicsLongDescription { get; private set; }
        public string NaicsCrossReference { get; private set; }

        /// <summary>
        /// Takes thirteen strings in property order with category last. A misplaced level compiles
        /// and stores a code under the wrong property, which then shows up in the wrong field or in
        /// the key.
        /// </summary>
        public NaicsIndustryDataSet (string naicsUSIndustryCode, string naicsUSIndustry, string naicsIndustryCode, string naicsIndustry, string naicsIndustryGroupCode,
            string naicsIndustryGroup, string naicsSubSectorCode, string naicsSubSector, string naicsSectorCode, string naicsSector, string naicsLongDescription,
            string naicsCrossReference, string category)
        {
            // Category is set before the other properties here, unlike in the advisor classes. No
            // assignment reads another property, so the order has no effect.
            Category = category;

            NaicsUSIndustryCode = naicsUSIndustryCode;
            NaicsUSIndustry = naicsUSIndustry;
            NaicsIndustryCode = naicsIndustryCode;
            NaicsIndustry = naicsIndustry;
            NaicsIndustryGroupCode = naicsIndustryGroupCode;
            NaicsIndustryGroup = naicsIndustryGroup;
            NaicsSubSectorCode = naicsSubSectorCode;
            NaicsSubSector = naicsSubSector;
            NaicsSectorCode = naicsSectorCode;
            NaicsSector = naicsSector;
            NaicsLongDescription = naicsLongDescription;
            NaicsCrossReference = naicsCrossReference;
        }

        public override string StringRepresentation
        {
            // Keys the row by its most detailed level only, code then name: "A1" and "Name1" give
            // "A1\tName1". The group, subsector and sector values are not in the key.
            get { return string.Format("{0}\t{1}", NaicsUSIndustryCode, NaicsUSIndustry); }
        }
    }

    /// <summary>
    /// The only record here whose key is a single property rather than two tab-joined ones.
    /// </summary>
    public class OwnershipHoldersDataSet : TypeaheadDataSetItem
    {
        public string OwnershipHolders { get; private set; }
        public string TextDescription { get; private set; }

        /// <summary>
        /// Stores the two strings and Category without checks. textDescription alone determines the
        /// key.
        /// </summary>
        public OwnershipHoldersDataSet(string ownershipHolders, string textDescription, string category)
        {
            Category = category;

            OwnershipHolders = ownershipHolders;
            TextDescription = textDescription;
        }

        public override string StringRepresentation
        {
            // Returns TextDescription directly without string.Format, so a null TextDescription
            // yields null rather than an empty string, and OwnershipHolders never appears in the
            // key.
            get { return TextDescription; }
        }
    }

    /// <summary>
    /// Holds a two-field suggestion whose key pairs OspublicCompany with Name.
    /// </summary>
    public class OwnershipPrivco : TypeaheadDataSetItem
    {
        public string OspublicCompany { get; private set; }
        public string Name { get; private set; }

        /// <summary>
        /// Copies ospublicCompany and name after setting Category. Both are plain strings, so their
        /// order at the call site must match.
        /// </summary>
        public OwnershipPrivco(string ospublicCompany, string name, string category)
        {
            Category = category;

            OspublicCompany = ospublicCompany;
            Name = name;
        }

        public override string StringRepresentation
        {
            // Joins OspublicCompany and Name with a tab, so a null OspublicCompany gives a key
            // that begins with the tab.
            get { return string.Format("{0}\t{1}", OspublicCompany, Name); }
        }
    }

    /// <summary>
    /// IsChild, IsFirm and HasNews are ints, not bools, and nothing here limits them to 0 or 1, so
    /// any integer passed in is stored.
    /// </summary>
    public class PevcInvestor : TypeaheadDataSetItem
    {
        public int IsChild { get; private set; }
        public int IsFirm { get; private set; }
        public int HasNews { get; private set; }
        public string InvestorUid { get; private set; }
        public string InvestorName { get; private set; }
        public string ShortNames { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        /// <summary>
        /// Kept as text and never parsed here, like AumUsd, so the caller's formatting is kept and
        /// no numeric comparison happens in this class.
        /// </summary>
        public string NumActivePortcos { get; private set; }
        public string AumUsd { get; private set; }
        public string Description { get; private set; }

        /// <summary>
        /// Takes three ints first, then ten strings ending with category. The ints are positional
        /// too, so swapping isChild and isFirm compiles and stores the flags crossed.
        /// </summary>
        public PevcInvestor(int isChild, int isFirm, int hasNews, string investorUid, string investorName, string shortNames, string localNames, string tradeNames,
            string formerNames, string numActivePortcos, string aumUsd, string description, string category)
        {
            IsChild = isChild;
            IsFirm = isFirm;
            HasNews = hasNews;
            InvestorUid = investorUid;
            InvestorName = investorName;
            ShortNames = shortNames;
            LocalNames = localNames;
            TradeNames = tradeNames;
            FormerNames = formerNames;
            NumActivePortcos = numActivePortcos;
            AumUsd = aumUsd;
            Description = description;
            Category = category;
        }

        public override string StringRepresentation
        {
            // Keys the investor by InvestorUid and InvestorName with a tab between. The alternate
            // name lists and description are stored but not in the key.
            get { return string.Format("{0}\t{1}", InvestorUid, InvestorName); }
        }
    }

    /// <summary>
    /// Unlike PevcInvestor, puts its single int, IsFirm, last among the data fields, and keys on
    /// Feid with EntityNameProper.
    /// </summary>
    public class PEFirmIs : TypeaheadDataSetItem
    {
        public string Feid { get; private set; }
        public string EntityNameProper { get; private set; }
        public string FilterTypeDescription { get; private set; }
        public string EntityShortName { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        public string Position { get; private set; }
        public string ActivePC { get; private set; }
        public string ActiveFunds { get; private set; }
        public int IsFirm { get; private set; }
        
        /// <summary>
        /// Ten strings, then the int isFirm, then category. Because isFirm sits between strings,
        /// dropping or adding a string argument fails to compile rather than silently shifting
        /// values past it.
        /// </summary>
        public PEFirmIs (string feid, string entityNameProper, string filterTypeDescription, string entityShortName, string localNames, string tradeNames,
            string formerNames, string position, string activePC, string activeFunds, int isFirm, string category)
        {
            Category = category;

            Feid = feid;
            EntityNameProper = entityNameProper;
            FilterTypeDescription = filterTypeDescription;
            EntityShortName = entityShortName;
            LocalNames = localNames;
            TradeNames = tradeNames;
            FormerNames = formerNames;
            Position = position;
            ActivePC = activePC;
            ActiveFunds = activeFunds;
            IsFirm = isFirm;
        }

        public override string StringRepresentation
        {
            // Feid "F9" and EntityNameProper "Beta" give "F9\tBeta". FilterTypeDescription,
            // Position and the activity counts do not affect the key.
            get { return string.Format("{0}\t{1}", Feid, EntityNameProper); }
        }
    }

    /// <summary>
    /// Starts with three int flags, HasNews, IsChild and IsShell, followed by twelve text fields,
    /// and keys on FundUid with FundName.
    /// </summary>
    public class PevcFund : TypeaheadDataSetItem
    {
        public int HasNews { get; private set; }
        public int IsChild { get; private set; }
        public int IsShell { get; private set; }
        public string FundUid { get; private set; }
        public string FundName { get; private set; }
        public string ShortNames { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        public string OpenDate { get; private set; }
        public string TopInstrument { get; private set; }
        public string TopTransaction { get; private set; }
        public string NumActiveInv { get; private set; }
        public string AmtRaisedUsd { get; private set; }
        public string Description { get; private set; }

        /// <summary>
        /// Three ints, then thirteen strings ending with category. The three ints share a type, so
        /// their order is not checked by the compiler.
        /// </summary>
        public PevcFund(int hasNews, int isChild, int isShell, string fundUid, string fundName, string shortNames, string localNames, string tradeNames,
            string formerNames, string openDate, string topInstrument, string topTransaction, string numActiveInv, string amtRaisedUsd, string description, string category)
        {
            HasNews = hasNews;
            IsChild = isChild;
            IsShell = isShell;
            FundUid = fundUid;
            FundName = fundName;
            ShortNames = shortNames;
            LocalNames = localNames;
            TradeNames = tradeNames;
            FormerNames = formerNames;
            OpenDate = openDate;
            TopInstrument = topInstrument;
            TopTransaction = topTransaction;
            NumActiveInv = numActiveInv;
            AmtRaisedUsd = amtRaisedUsd;
            Description = description;
            Category = category;
        }

        public override string StringRepresentation
        {
            // Joins FundUid and FundName with a tab. OpenDate, AmtRaisedUsd and the other text
            // fields stay out of the key.
            get { return string.Format("{0}\t{1}", FundUid, FundName); }
        }
    }

    /// <summary>
    /// Places its one int, HasNews, just before category, and builds the same Feid and
    /// EntityNameProper key as PEFirmIs.
    /// </summary>
    public class PEFund : TypeaheadDataSetItem
    {
        public string Feid { get; private set; }
        public string EntityNameProper { get; private set; }
        public string EntityShortName { get; private set; }
        public string LocalNames { get; private set; }
        public string TradeNames { get; private set; }
        public string FormerNames { get; private set; }
        public string OpenDate { get; private set; }
        public int HasNews { get; private set; }

        /// <summary>
        /// Seven strings, the int hasNews, then category. Each is assigned unchanged after Category
        /// is set.
        /// </summary>
        public PEFund(string feid, string entityNameProper, string entityShortName, string localNames, string tradeNames, string formerNames, string openDate, int hasNews, string category)
        {
            Category = category;

            Feid = feid;
            EntityNameProper = entityNameProper;
            EntityShortName = entityShortName;
            LocalNames = localNames;
            TradeNames = tradeNames;
            FormerNames = formerNames;
            OpenDate = openDate;
            HasNews = hasNews;
        }

        public override string StringRepresentation
        {
            // Produces the same key shape as PEFirmIs, so a firm and a fund with equal Feid and
            // EntityNameProper give equal strings, and only type or Category separates them.
            get { return string.Format("{0}\t{1}", Feid, EntityNameProper); }
        }
    }

    /// <summary>
    /// Minimal two-field record, an ID and a name, both of which make up the key.
    /// </summary>
    public class PipeAdvisors : TypeaheadDataSetItem
    {
        public string AdvisorID { get; private set; }
        public string AdvisorName { get; private set; }
        
        /// <summary>
        /// Stores advisorID and advisorName after Category. No argument is checked, so null or
        /// empty IDs pass through.
        /// </summary>
        public PipeAdvisors(string advisorID, string advisorName, string category)
        {
            Category = category;

            AdvisorID = advisorID;
            AdvisorName = advisorName;
        }

        public override string StringRepresentation
        {
            // AdvisorID "3" and AdvisorName "Gamma" give "3\tGamma".
            get { return string.Format("{0}\t{1}", AdvisorID, AdvisorName); }
        }
    }

    /// <summary>
    /// Same two-field shape as PipeAdvisors, with agent-named properties.
    /// </summary>
    public class PipeAgents : TypeaheadDataSetItem
    {
        public string AgentID { get; private set; }
        public string AgentName { get; private set; }

        /// <summary>
        /// Assigns agentID and agentName in that order. The two strings can be swapped by a caller
        /// without a compile error.
        /// </summary>
        public PipeAgents(string agentID, string agentName, string category)
        {
            Category = category;

            AgentID = agentID;
            AgentName = agentName;
        }

        public override string StringRepresentation
        {
            // Joins AgentID and AgentName with a tab, writing null as an empty segment.
            get { return string.Format("{0}\t{1}", AgentID, AgentName); }
        }
    }

    /// <summary>
    /// Two-field record keyed on FirmID and FirmName.
    /// </summary>
    public class PipeCounsels : TypeaheadDataSetItem
    {
        public string FirmID { get; private set; }
        public string FirmName { get; private set; }

        /// <summary>
        /// Copies firmID and firmName unchanged after setting Category.
        /// </summary>
        public PipeCounsels(string firmID, string firmName, string category)
        {
            Category = category;

            FirmID = firmID;
            FirmName = firmName;
        }

        public override string StringRepresentation
        {
            // FirmID "" and FirmName "Delta" give "\tDelta", so a missing ID still leaves the
            // leading tab.
            get { return string.Format("{0}\t{1}", FirmID, FirmName); }
        }
    }

    /// <summary>
    /// Holds one deal with two identifiers and three entity fields. Its key has the same shape as
    /// MergerStatDeal's, so the two are distinguished only by type or Category.
    /// </summary>
    public class PipeDeals : TypeaheadDataSetItem
    {
        public string DealID { get; private set; }
        public string DealIDDisplay { get; private set; }
        public string CompUID { get; private set; }
        public string EntityProperName { get; private set; }
        public string EntityName { get; private set; }

        /// <summary>
        /// Six string parameters: deal ID, display ID, CompUID, proper name, entity name, category.
        /// Keep this order at every call site.
        /// </summary>
        public PipeDeals(string dealID, string dealIDDIsplay, string compUID, string entityProperName, string entityName, string category)
        {
            Category = category;

            DealID = dealID;
            DealIDDisplay = dealIDDIsplay;
            CompUID = compUID;
            EntityProperName = entityProperName;
            EntityName = entityName;
        }

        public override string StringRepresentation
        {
            // Keys on DealID and DealIDDisplay. CompUID and the entity names are stored but
            // ignored here.
            get { return string.Format("{0}\t{1}", DealID, DealIDDisplay); }
        }
    }

    /// <summary>
    /// Holds an entity suggestion with two identifiers and two name fields.
    /// </summary>
    public class PipeEntities : TypeaheadDataSetItem
    {
        // this class contains all of the properties that we need for our typeahead
        public string EntityID { get; private set; }
        public string CompUID { get; private set; }
        public string EntityProperName { get; private set; }
        public string EntityNames { get; private set; }

        /// <summary>
        /// Assigns the four entity fields after Category without any checks.
        /// </summary>
        public PipeEntities(string entityID, string compUID, string entityProperName, string entityNames, string category)
        {
            Category = category;

            EntityID = entityID;
            CompUID = compUID;
            EntityProperName = entityProperName;
            EntityNames = entityNames;
        }

        // string representation of the typeahead, eg. EntityID:CompUID
        public override string StringRepresentation
        {
            // Both halves of the key are identifiers. EntityProperName and EntityNames are not in
            // it, so two suggestions with equal IDs but different names give equal keys.
            get { return string.Format("{0}\t{1}", EntityID, CompUID); }
        }
    }

    /// <summary>
    /// Two-field record pairing a fund ID with its name.
    /// </summary>
    public class PipeFunds : TypeaheadDataSetItem
    {
        public string FundID { get; private set; }
        public string FundName { get; private set; }

        /// <summary>
        /// Stores fundID and fundName as given after Category.
        /// </summary>
        public PipeFunds(string fundID, string fundName, string category)
        {
            Category = category;

            FundID = fundID;
            FundName = fundName;
        }

        public override string StringRepresentation
        {
            // FundID "F1" and FundName "Epsilon" give "F1\tEpsilon".
            get { return string.Format("{0}\t{1}", FundID, FundName); }
        }
    }

    /// <summary>
    /// Two-field record whose Regions value and Name form the key.
    /// </summary>
    public class RegionsDataSet : TypeaheadDataSetItem
    {
        public string Regions { get; private set; }
        public string Name { get; private set; }

        /// <summary>
        /// Copies regions and name unchanged, setting Category first.
        /// </summary>
        public RegionsDataSet(string regions, string name, string category)
        {
            Category = category;

            Regions = regions;
            Name = name;
        }

        public override string StringRepresentation
        {
            // Joins Regions and Name with a tab. Whatever text Regions holds is copied into the
            // key verbatim.
            get { return string.Format("{0}\t{1}", Regions, Name); }
        }
    }

    /// <summary>
    /// Stores a code hierarchy as a key, four code and name pairs, and a long description. Nothing
    /// checks that the pairs are consistent.
    /// </summary>
    public class SicIndustryDataSet : TypeaheadDataSetItem
    {
        public string SicIndustryCodeKey { get; private set; }
        public string SicIndustryCode { get; private set; }
        public string SicIndustry { get; private set; }
        public string SicIndustryGroupCode { get; private set; }
        public string SicIndustryGroup { get; private set; }
        public string SicMajorGroupCode { get; private set; }
        public string SicMajorGroup { get; private set; }
        public string SicDivisionCode { get; private set; }
        public string SicDivision { get; private set; }
        public string SicLongDescription { get; private set; }

        /// <summary>
        /// Ten data strings then category, eleven in all, assigned in property order. A misplaced
        /// level compiles silently.
        /// </summary>
        public SicIndustryDataSet(string sicIndustryCodeKey, string sicIndustryCode, string sicIndustry, string sicIndustryGroupCode, string sicIndustryGroup, string sicMajorGroupCode, 
            string sicMajorGroup, string sicDivisionCode, string sicDivision, string sicLongDescription, string category)
        {
            Category = category;

            SicIndustryCodeKey = sicIndustryCodeKey;
            SicIndustryCode = sicIndustryCode;
            SicIndustry = sicIndustry;
            SicIndustryGroupCode = sicIndustryGroupCode;
            SicIndustryGroup = sicIndustryGroup;
            SicMajorGroupCode = sicMajorGroupCode;
            SicMajorGroup = sicMajorGroup;
            SicDivisionCode = sicDivisionCode;
            SicDivision = sicDivision;
            SicLongDescription = sicLongDescription;
        }

        public override string StringRepresentation
        {
            // Keys on SicIndustryCodeKey followed by SicIndustryCode rather than a name, unlike
            // NaicsIndustryDataSet, which pairs its code with its name. For example, "K1" and "C1"
            // give "K1\tC1".
            get { return string.Format("{0}\t{1}", SicIndustryCodeKey, SicIndustryCode); }
        }
    }

    /// <summary>
    /// Holds Mnemonic, Description, DbName and Weight. Weight is text and never parsed here, so any
    /// ranking by it happens elsewhere.
    /// </summary>
    public class SLCom : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }
        
        /// <summary>
        /// Takes four data strings then category. Mnemonic and Description go into the key, while
        /// DbName and Weight are only stored.
        /// </summary>
        public SLCom(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Mnemonic "M1" and Description "Rate" give "M1\tRate".
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Same shape as the SL-prefixed records but without DbName: Mnemonic, Description, Weight.
    /// </summary>
    public class EconReports : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string Weight { get; private set; }

        /// <summary>
        /// Three data strings then category, copied unchanged.
        /// </summary>
        public EconReports(string mnemonic, string description, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Joins Mnemonic and Description with a tab. Weight does not enter the key.
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Same four text fields and key as SLCom. Only the concrete type and Category distinguish
    /// them.
    /// </summary>
    public class SLEcon : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }
        
        /// <summary>
        /// Copies mnemonic, description, dbName and weight after Category.
        /// </summary>
        public SLEcon(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Keys on Mnemonic and Description, so equal pairs across the SL-prefixed types give
            // equal strings.
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Another Mnemonic, Description, DbName and Weight record, identical in behavior to SLCom.
    /// </summary>
    public class SLEq : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }
        
        /// <summary>
        /// Assigns its four fields positionally. Swapping dbName and weight compiles.
        /// </summary>
        public SLEq(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Tab-joins Mnemonic and Description, with null written as an empty segment.
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Same field set and key as the other SL-prefixed records.
    /// </summary>
    public class SLFi : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }

        /// <summary>
        /// Copies the four strings and Category unchanged.
        /// </summary>
        public SLFi(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Mnemonic "X" with a null Description gives "X\t".
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Same four-field shape, keyed on Mnemonic and Description.
    /// </summary>
    public class SLFx : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }
        
        /// <summary>
        /// Stores its arguments as given after Category.
        /// </summary>
        public SLFx(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Joins Mnemonic and Description with a tab. DbName and Weight are left out.
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Last of the SL-prefixed records, matching the others field for field.
    /// </summary>
    public class SLIr : TypeaheadDataSetItem
    {
        public string Mnemonic { get; private set; }
        public string Description { get; private set; }
        public string DbName { get; private set; }
        public string Weight { get; private set; }
        
        /// <summary>
        /// Positional copy of mnemonic, description, dbName and weight.
        /// </summary>
        public SLIr(string mnemonic, string description, string dbName, string weight, string category)
        {
            Category = category;

            Mnemonic = mnemonic;
            Description = description;
            DbName = dbName;
            Weight = weight;
        }

        public override string StringRepresentation
        {
            // Keys on Mnemonic and Description, like its siblings.
            get { return string.Format("{0}\t{1}", Mnemonic, Description); }
        }
    }

    /// <summary>
    /// Holds Name, Path, CAccess and Id. This four-field shape is shared by every UB-prefixed and
    /// PeldaTro-prefixed record below.
    /// </summary>
    public class UBEqExchange : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Parameter order is name, path, cAccess, id, then category. Id comes after CAccess even
        /// though neither is in the key.
        /// </summary>
        public UBEqExchange(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path: "Main" and "/a/b" give "Main\t/a/b". Id is not part of the
            // key, so two items with different Ids but the same Name and Path give equal strings.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }

    /// <summary>
    /// Same Name, Path, CAccess and Id record as UBEqExchange, distinguished only by type and
    /// Category.
    /// </summary>
    public class UBEqGeography : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Copies the four strings unchanged after Category.
        /// </summary>
        public UBEqGeography(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Joins Name and Path with a tab. Whatever separators Path contains are copied
            // verbatim into the key.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Another Name, Path, CAccess and Id record with the Name and Path key.
    /// </summary>
    public class UBEqIndex : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Positional copy. Swapping cAccess and id compiles and is not caught here.
        /// </summary>
        public UBEqIndex(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Tab-joins Name and Path, writing null as an empty segment.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same four-field shape as the other UB-prefixed records.
    /// </summary>
    public class UBEqIndustry : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Stores name, path, cAccess and id as given.
        /// </summary>
        public UBEqIndustry(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path. CAccess and Id are only stored.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same shape and key as its siblings.
    /// </summary>
    public class UBEqSecurity : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Assigns each argument to its matching property after Category.
        /// </summary>
        public UBEqSecurity(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // A null Name with Path "/p" gives "\t/p".
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Name, Path, CAccess and Id record, identical in behavior to the UBEq-prefixed ones.
    /// </summary>
    public class UBFiGeography : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Positional copy of the four fields.
        /// </summary>
        public UBFiGeography(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Joins Name and Path with a tab.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same four-field record, keyed on Name and Path.
    /// </summary>
    public class UBFiIndustry : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Copies its arguments unchanged.
        /// </summary>
        public UBFiIndustry(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path, leaving CAccess and Id out.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same four-field shape as the other UB-prefixed records.
    /// </summary>
    public class UBFiIssueDetails : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Stores name, path, cAccess and id after Category.
        /// </summary>
        public UBFiIssueDetails(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Tab-joins Name and Path.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Another record of the shared Name, Path, CAccess and Id shape.
    /// </summary>
    public class UBFiRatings : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Positional copy, with no argument checked.
        /// </summary>
        public UBFiRatings(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path, so items differing only in Id collide.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same four fields, keyed on Name and Path.
    /// </summary>
    public class UBOSSFunds : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Copies the four strings and Category as given.
        /// </summary>
        public UBOSSFunds(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Joins Name and Path with a tab.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Shares the Name, Path, CAccess and Id shape and key.
    /// </summary>
    public class UBOSSInstitutions : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Assigns each argument positionally after Category.
        /// </summary>
        public UBOSSInstitutions(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path. CAccess and Id are only stored.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Same four-field record as the other UBOSS-prefixed types.
    /// </summary>
    public class UBOSSStakes : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Copies name, path, cAccess and id unchanged.
        /// </summary>
        public UBOSSStakes(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Tab-joins Name and Path, with null written as empty.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Uses the same Name, Path, CAccess and Id shape as the UB-prefixed records, under a different
    /// prefix.
    /// </summary>
    public class PeldaTroDomiciles : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Positional copy of the four strings after Category.
        /// </summary>
        public PeldaTroDomiciles(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Keys on Name and Path, so equal pairs across this and the UB-prefixed types give
            // equal strings.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
    
    /// <summary>
    /// Last record of the shared four-field shape.
    /// </summary>
    public class PeldaTroHedgeFunds : TypeaheadDataSetItem
    {
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string CAccess { get; private set; }
        public string Id { get; private set; }

        /// <summary>
        /// Stores its arguments as given, with no checks.
        /// </summary>
        public PeldaTroHedgeFunds(string name, string path, string cAccess, string id, string category)
        {
            Category = category;

            Name = name;
            Path = path;
            CAccess = cAccess;
            Id = id;
        }

        public override string StringRepresentation
        {
            // Joins Name and Path with a tab. Id and CAccess are not part of the key.
            get { return string.Format("{0}\t{1}", Name, Path); }
        }
    }
}
