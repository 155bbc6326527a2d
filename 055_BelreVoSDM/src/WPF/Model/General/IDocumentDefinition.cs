using System.ComponentModel;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Implementers raise PropertyChanged so bound views can follow changes to this definition.
    /// </summary>
    public interface IDocumentDefinition : INotifyPropertyChanged
    {
        SDMUtilities.Models.DocumentType DocumentType { get; }
        
        /// <summary>
        /// Url and Title are the only members callers can assign; every other property is read-only
        /// through this interface.
        /// </summary>
        string Url { get; set; }
        string Title { get; set; }
        bool IsBelreVoDoc { get; }
        string AddressBarString { get; }
        string NavigationHistoryUrl { get; }
        string NavigationHistoryTitle { get; }
        bool IsLocal { get; }
        string OldSdmCompatibleUrl { get; }

        /// <summary>
        /// Returns a copy of the current subdocument definition. All care should be taken in the call site, to ensure that the deep copy contains the expected content.
        /// </summary>
        /// <returns>Returns a copy of the current subdocument definition instance.</returns>
        IDocumentDefinition GetCopy();
    }
}
