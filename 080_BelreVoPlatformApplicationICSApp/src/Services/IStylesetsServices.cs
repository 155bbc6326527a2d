namespace BelreVo.Platform.Application.ICS.Application.Services
{
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using System.Threading.Tasks;

    /// <summary>
    /// The members of StylesetsServices that its callers use through the service; StylesetsServices implements it.
    /// </summary>
    public interface IStylesetsServices
    {
        Task LoadInitialStylesetAsync();
        Task OpenStylesetAsync();
        Task OpenStylesetAsync(IO.FilePathInfo stylesetPath);
        IO.FilePathInfo ChooseStyleset();
        Task<StylesetDocument> GetCurrentStylesetAsync();
        Task LoadStylesetAsync(StylesetDocument styleset);
    }
}
