/*
 * Turns one JSON result row from a named typeahead dataset into a typed TypeaheadDataSetItem. The
 * constructor fills a lookup table whose keys are dataset names and whose values are lambdas. Each
 * lambda reads a fixed set of property names from the row's JObject, casts each to string or int,
 * and passes them to a dataset-specific constructor along with the dataset name. Create is the
 * single entry point: it looks up the name and runs the matching lambda, or returns null when the
 * name is not in the table. The table is written only in the constructor and only read by Create
 * afterwards.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    using log4net;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Each instance builds its own copy of the full table in its constructor, so creating many
    /// instances repeats the work of allocating every entry and lambda. Reusing one instance avoids
    /// that. Nothing in the class changes after construction.
    /// </summary>
    internal class IDWidgetTypeaheadDataSetItemCreator
    {
        /// <summary>
        /// Keys are dataset names, matched exactly. Each value takes the raw JSON row and the
        /// dataset name and returns the built item. Every item type constructed in the table must
        /// be assignable to TypeaheadDataSetItem for its lambda to fit this delegate type. Adding a
        /// new dataset means adding one entry here, in the constructor's initializer.
        /// </summary>
        Dictionary<string, Func<JObject, string, TypeaheadDataSetItem>> FunctionDictionary;

        static readonly ILog Log = LogManager.GetLogger(typeof(IDWidgetTypeaheadDataSetItemCreator));

        /// <summary>
        /// All the mapping knowledge lives in this constructor. The dataset name selects which JSON
        /// property names are read, in what order, and with which casts. The order of arguments in
        /// each lambda must match the parameter order of the item constructor it calls. Because
        /// most arguments are strings, swapping two of them still compiles but silently fills the
        /// wrong fields.
        /// </summary>
        public IDWidgetTypeaheadDataSetItemCreator()
        {
            // A collection initializer calls Add for each pair, so a repeated key would throw an
            // ArgumentException here and make the constructor fail, leaving no usable instance.
            // Inside each lambda, x["name"] returns null for a missing property. A string cast of
            // that null gives null, so absent text fields reach the item constructor as null. An
            // int cast of a missing or null property throws instead of yielding zero. Rows for
            // datasets with int fields, such as has_news, is_primary, is_child or priority, must
            // therefore carry those fields. Some entries share an item class but keep their own
            // key. For example, sl_econ and sl_econ_sidebar both build SLEcon, and the type
            // argument is what tells those items apart. The lambdas receive type as a parameter
            // rather than capturing a literal, so each item is stamped with the key Create was
            // actually called with. Worked example: for the key forex and a row
            // {"ticker":"A","name":"B"}, the lambda yields new Forex("A", "B", "forex").
            FunctionDictionary = new Dictionary<string, Func<JObject, string, TypeaheadDataSetItem>>
            {
                {"commodities", (x, type) => new Commodities( (string)x["tickreg"],(string)x["name"], type ) },

                {"countries", (x, type) => new CountriesDataSet( (string)x["Countries"],(string)x["name"], type ) },

                {"fixed_income", (x, type) => new FixedIncome( (string)x["default_id"],(string)x["issue_name"],(string)x["issue_status"],(string)x["class_code"],(string)x["parent_id"], type ) },

                {"futures_cc", (x, type) => new FuturesCC( (string)x["Futures"],(string)x["Description"],(string)x["name"], type ) },

                {"mil", (x, type) => new Mil( (string)x["Equities"],(string)x["Description"], type ) },

                {"mq_etf", (x, type) => new MqEtf( (string)x["ExchTradedFunds"],(string)x["Description"],(string)x["name"], type ) },

                {"mq_forex", (x, type) => new MqForex( (string)x["Forex"],(string)x["Description"], type ) },

                {"mq_idx", (x, type) => new MqIdx( (string)x["Indices"],(string)x["Description"],(int)x["is_primary"], (string)x["family_order"],(string)x["sector_level"],(string)x["headline_order"],(string)x["name"], type ) },

                {"mq_mf", (x, type) => new MqMf( (string)x["MutualFunds"],(string)x["Description"],(string)x["name"], type ) },

                {"pe", (x, type) => new PE( (string)x["feid"],(string)x["entity_name_proper"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["position"],(string)x["active_pc"],(string)x["active_funds"],(int)x["has_news"], type ) },

                {"people", (x, type) => new People( (string)x["person_uid"],(string)x["full_name"],(string)x["primary_compuid"],(string)x["primary_company"],(string)x["primary_title"], type ) },

                {"yields", (x, type) => new YieldsDataSet( (string)x["Yields"],(string)x["name"], type ) },

                {"cni_advisors", (x, type) => new CNIAdvisors( (string)x["advisor_entity_id"], (string)x["advisor_entity_name"], (string)x["advisor_compuid"], type ) },

                {"cni_other_roles", (x, type) => new CNIOtherRoles( (string)x["advisor_entity_id"], (string)x["advisor_entity_name"], (string)x["advisor_compuid"], type ) },

                {"cni_deals", (x, type) => new CNIDeals( (string)x["deal_id"], (string)x["deal_id_display"], (string)x["compuid"], (string)x["entity_proper_name"], (string)x["entity_name"], type ) },

                {"cni_entities", (x, type) => new CNIEntities( (string)x["entity_id"], (string)x["compuid"], (string)x["ticker"], (string)x["identifier"], (string)x["entity_proper_name"], (string)x["entity_names"], type ) },

                {"cni_parent_advisors", (x, type) => new CNIParentAdvisors( (string)x["advisor_parent_entity_id"], (string)x["advisor_parent_entity_name"], (string)x["advisor_parent_compuid"], type ) },

                {"cni_parent_other_roles", (x, type) => new CNIParentOtherRoles( (string)x["advisor_parent_entity_id"], (string)x["advisor_parent_entity_name"], (string)x["advisor_parent_compuid"], type ) },

                {"econ_reports", (x, type) => new EconReports( (string)x["mnemonic"],(string)x["description"],(string)x["weight"], type ) },

                {"etf", (x, type) => new ETF( (string)x["tickreg"],(string)x["name"], type ) },

                {"equity", (x, type) => new Equity( (string)x["comp_uid"],(string)x["equity_type"],(string)x["market_cap"],(string)x["name"],(string)x["region"],(string)x["ticker"], type ) },

                {"factsearch_components", (x, type) => new FactSearchComponents( (string)x["name"], (string)x["display_name"], (string)x["type"], (string)x["stage"], (string)x["shortcut"], (string)x["file_name"], (string)x["description"], (string)x["chart_type"], (string)x["caccess"], (string)x["keywords_veryhigh"], (string)x["keywords_high"],(string)x["keywords_medium"],(string)x["keywords_low"],(string)x["keywords_verylow"], (int)x["priority"], type ) },

                {"forex", (x, type) => new Forex( (string)x["ticker"],(string)x["name"], type ) },

                {"fl2_search", (x, type) => new FL2Search( (string)x["name"], (string)x["description"], (string)x["type"], (string)x["caccess"], (string)x["build_label"], (string)x["library"], (string)x["source"], type ) },

                {"idx", (x, type) => new IDX( (string)x["id"],(string)x["name"],(int)x["is_primary"],(int)x["family_order"],(string)x["sector_level"],(string)x["headline_order"], type ) },

                {"infosecdb", (x, type) => new InfoSecDB( (string)x["doc_id"],(string)x["formula_name"],(string)x["description"],(int)x["isscr"],(int)x["isfql"],(int)x["internal"],(int)x["iseq_scruniv"],(int)x["isdebt_scruniv"],(string)x["key_item"],(string)x["urank"],(string)x["caccess_form_cat_lib"],(string)x["fl2_form_weight"],(string)x["fl_ver_bitmask"], type ) },

                {"markets_bmark", (x, type) => new MarketsBMark( (string)x["symbol"], (string)x["name"], type ) },

                {"mergerstat_acquirer_all", (x, type) => new MergerStatAcquirerAll( (string)x["company_feid"], (string)x["company_id"], (string)x["company_name"], type ) },

                {"mergerstat_target_all", (x, type) => new MergerStatTargetAll( (string)x["company_feid"], (string)x["company_id"], (string)x["company_name"], type ) },

                {"mergerstat_acquirer_accountant", (x, type) => new MergerStatAcquirerAccountant( (string)x["advisor_id"], (string)x["advisor_compuid"], (string)x["advisor_ultimate_parent"], (string)x["advisor_name"], (string)x["advisor_full_name"], type ) },

                {"mergerstat_acquirer_financial_advisor", (x, type) => new MergerStatAcquirerFinancialAdvisor( (string)x["advisor_id"], (string)x["advisor_compuid"], (string)x["advisor_ultimate_parent"], (string)x["advisor_name"], (string)x["advisor_full_name"], type ) },

                {"mergerstat_acquirer_legal_advisor", (x, type) => new MergerStatAcquirerLegalAdvisor( (string)x["advisor_id"], (string)x["advisor_compuid"], (string)x["advisor_ultimate_parent"], (string)x["advisor_name"], (string)x["advisor_full_name"], type ) },

                {"mergerstat_deal", (x, type) => new MergerStatDeal( (string)x["deal_id"], (string)x["deal_id_display"], (string)x["announce_date"], (string)x["target_name"], (string)x["acquirer_name"], (string)x["rank_value"], type ) },

                {"mf", (x, type) => new MF( (string)x["tickreg"],(string)x["name"],(string)x["mf_type"], type ) },

                {"naics_industry", (x, type) => new NaicsIndustryDataSet( (string)x["naics_us_industry_code"],(string)x["naics_us_industry"],(string)x["naics_industry_code"],(string)x["naics_industry"],(string)x["naics_industry_group_code"],(string)x["naics_industry_group"],(string)x["naics_sub_sector_code"],(string)x["naics_sub_sector"],(string)x["naics_sector_code"],(string)x["naics_sector"],(string)x["naics_long_description"],(string)x["naics_cross_reference"], type) },

                {"ownership_holders", (x, type) => new OwnershipHoldersDataSet( (string)x["OwnershipHolders"], (string)x["text_description"], type) },

                {"ownership_privco", (x, type) => new OwnershipPrivco( (string)x["OSPrivateCompany"], (string)x["name"], type) },

                {"pe_firm_is", (x, type) => new PEFirmIs( (string)x["feid"],(string)x["entity_name_proper"],(string)x["filer_type_description"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["position"],(string)x["active_pc"],(string)x["active_funds"],(int)x["is_firm"], type ) },

                {"pe_fund", (x, type) => new PEFund( (string)x["feid"],(string)x["entity_name_proper"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["open_date"],(int)x["has_news"], type ) },

                {"pevc_firm", (x, type) => new PevcFirm( (int)x["is_child"],(int)x["is_shell"],(int)x["has_news"],(string)x["firm_uid"],(string)x["firm_name"],(string)x["short_names"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["num_active_portcos"],(string)x["pe_type"],(string)x["pe_subtype"],(string)x["aum_usd"],(string)x["top_instrument"],(string)x["top_transaction"],(string)x["description"], type ) },

                {"pevc_fund", (x, type) => new PevcFund( (int)x["has_news"],(int)x["is_child"],(int)x["is_shell"],(string)x["fund_uid"],(string)x["fund_name"],(string)x["short_names"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["open_date"],(string)x["top_instrument"],(string)x["top_transaction"],(string)x["num_active_inv"],(string)x["amt_raised_usd"],(string)x["description"], type ) },

                {"pevc_investor", (x, type) => new PevcInvestor( (int)x["is_child"],(int)x["is_firm"],(int)x["has_news"],(string)x["investor_uid"],(string)x["investor_name"],(string)x["short_names"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["num_active_portcos"],(string)x["aum_usd"],(string)x["description"], type ) },

                {"pipe_advisors", (x, type) => new PipeAdvisors( (string)x["advisor_id"],(string)x["advisor_name"], type ) },

                {"pipe_agents", (x, type) => new PipeAgents( (string)x["agent_id"],(string)x["agent_name"], type ) },

                {"pipe_counsels", (x, type) => new PipeCounsels( (string)x["firm_id"],(string)x["firm_name"], type ) },

                {"pipe_deals", (x, type) => new PipeDeals( (string)x["deal_id"], (string)x["deal_id_display"], (string)x["compuid"], (string)x["entity_proper_name"], (string)x["entity_name"], type ) },

                {"pipe_entities", (x, type) => new PipeEntities( (string)x["entity_id"], (string)x["compuid"], (string)x["entity_proper_name"], (string)x["entity_names"], type ) },

                {"pipe_funds", (x, type) => new PipeFunds( (string)x["fund_id"],(string)x["fund_name"], type ) },

                {"privco", (x, type) => new Privco( (string)x["feid"],(string)x["entity_name_proper"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["website"],(string)x["revenue_usd"],(string)x["position"],(string)x["ff_covered"],(string)x["pevc_backed"],(int)x["has_news"],(int)x["is2_entity"], type ) },

                {"privco_in_registration", (x, type) => new PrivcoInRegistration( (string)x["feid"],(string)x["entity_name_proper"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["website"],(string)x["revenue_usd"],(string)x["position"],(string)x["ff_covered"],(string)x["pevc_backed"],(int)x["has_news"],(int)x["is2_entity"], type ) },

                {"privco_pevc_backed", (x, type) => new PrivcoPevcBacked( (string)x["feid"],(string)x["entity_name_proper"],(string)x["entity_short_name"],(string)x["local_names"],(string)x["trade_names"],(string)x["former_names"],(string)x["website"],(string)x["revenue_usd"],(string)x["position"],(string)x["ff_covered"],(string)x["pevc_backed"],(int)x["has_news"],(int)x["is2_entity"], type ) },

                {"regions", (x, type) => new RegionsDataSet( (string)x["regions"],(string)x["name"], type ) },

                {"sic_industry", (x, type) => new SicIndustryDataSet( (string)x["sic_industry_code_key"],(string)x["sic_industry_code"],(string)x["sic_industry"],(string)x["sic_industry_group_code"],(string)x["sic_industry_group"],(string)x["sic_major_group_code"],(string)x["sic_major_group"],(string)x["sic_division_code"],(string)x["sic_division"],(string)x["sic_long_description"], type) },

                {"sl_com", (x, type) => new SLCom( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_econ", (x, type) => new SLEcon( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_econ_sidebar", (x, type) => new SLEcon( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_eq", (x, type) => new SLEq( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_fi", (x, type) => new SLFi( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_fx", (x, type) => new SLFx( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"sl_ir", (x, type) => new SLIr( (string)x["mnemonic"],(string)x["description"],(string)x["db_name"],(string)x["weight"], type ) },

                {"ub_eq_exchange", (x, type) => new UBEqExchange( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_eq_geography", (x, type) => new UBEqGeography( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_eq_index", (x, type) => new UBEqIndex( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_eq_industry", (x, type) => new UBEqIndustry( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_eq_security", (x, type) => new UBEqSecurity( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_fi_geography", (x, type) => new UBFiGeography( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_fi_industry", (x, type) => new UBFiIndustry( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_fi_issue_details", (x, type) => new UBFiIssueDetails( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_fi_ratings", (x, type) => new UBFiRatings( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_oss_funds", (x, type) => new UBOSSFunds( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_oss_institutions", (x, type) => new UBOSSInstitutions( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_oss_stakes", (x, type) => new UBOSSStakes( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_domiciles", (x, type) => new PeldaTroDomiciles( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_hedge_funds", (x, type) => new PeldaTroHedgeFunds( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_institutions", (x, type) => new PeldaTroInstitutions( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_products", (x, type) => new PeldaTroProducts( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_rankings", (x, type) => new PeldaTroRankings( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_screen_asia_funds", (x, type) => new PeldaTroScreenAsiaFunds( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_screen_intl_funds", (x, type) => new PeldaTroScreenIntlFunds( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"ub_spar_screen_sep_accts", (x, type) => new PeldaTroScreenSepAccts( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"us_spar_screen_us_funds", (x, type) => new PeldaTroScreenUSFunds( (string)x["name"], (string)x["path"], (string)x["caccess"], (string)x["id"], type) },

                {"yield_curves", (x, type) => new YieldCurves( (string)x["ticker"], (string)x["synonyms"], (string)x["name"], type ) },

                {"tullet_rates", (x, type) => new TulletRates( (string)x["id"], (string)x["name"], (string)x["type"], type ) },

                {"mf_caccess", (x, type) => new MFCACCESS( (string)x["ticker"],(string)x["name"], type ) }

            };
        }

        /// <summary>
        /// Gets its result in one dictionary lookup followed by at most one delegate call. There is
        /// no fallback or partial match. The type string must equal a key character for character,
        /// because the dictionary uses the default string comparer, which is ordinal and
        /// case-sensitive. So Forex or a name with trailing spaces misses and returns null. A null
        /// type makes TryGetValue throw an ArgumentNullException rather than return null. A null x
        /// does not fail at lookup, but it throws as soon as the matching lambda indexes into it.
        /// Exceptions raised by the JSON casts or by the item constructors pass straight to the
        /// caller; none are caught or logged here.
        /// </summary>
        public TypeaheadDataSetItem Create(string type, JObject x)
        {
            // The initial null is never read. TryGetValue always assigns its out argument, setting
            // it to the delegate on a hit and to null on a miss.
            Func<JObject, string, TypeaheadDataSetItem> result = null;
            // On a hit, the same type string that found the entry is handed back to the lambda, so
            // the created item records which dataset it came from. Worked example:
            // Create("mq_idx", row) reads Indices, Description, is_primary as int, family_order,
            // sector_level, headline_order and name from the row, then returns an MqIdx whose type
            // is mq_idx.
            if (FunctionDictionary.TryGetValue(type, out result)) return result(x, type);
            // An unknown dataset name is reported only through this null, not through an exception
            // or a log entry. Callers must check for null before using the item, or skip rows from
            // datasets the table does not cover.
            return null;
        }
    }
}
