namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Excel External Link that Named Ranges referring to external sheets or cells
    /// </summary>
    public class ExternalLink
    {
        /// <summary>
        /// Name of Named Range
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Reference Address - (Status -> If active (capable of being updated))
        /// </summary>
        public string Status { get; set; }

        /// <summary>
        /// Excel Name Type 
        /// </summary>
        public string Type { get; set; }
    }

    /// <summary>
    /// Base type options for parameters
    /// </summary>
    public class ExternalLinkOptionsBase
    {
        /// <summary>
        /// WorkBook to operate on
        /// </summary>
        public string WorkbookName { get; set; }
    }

    /// <summary>
    /// Required Parameters to get External Links
    /// </summary>
    public class GetExternalLinkOptions : ExternalLinkOptionsBase
    {
        /// <summary>
        /// What Excel Named Ranges based on link type 
        /// </summary>
        public LinkTypes[] Types { get; set; }
    }

    /// <summary>
    /// Required Parameters to Break External Links
    /// </summary>
    public class BreakExternalLinkOptions : ExternalLinkOptionsBase
    {

    }
}
