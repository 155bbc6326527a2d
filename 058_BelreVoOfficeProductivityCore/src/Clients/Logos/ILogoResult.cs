/*
 * Logo search result with id, name, logo and website strings, plus a WPF bitmap image.
 */
using System.Windows.Media.Imaging;

namespace BelreVo.Office.Productivity.Core.Clients.Logos;

public interface ILogoResult
{
    string Id { get; set; }

    string Name { get; set; }

    string Logo { get; set; }

    string Website { get; set; }

    BitmapImage LogoImage { get; set; }
}
