using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    /// <summary>
    /// What controls a parameter's value from outside the chart (a reference to a document's cell,
    /// the debug view): its name and image are shown beside the parameter, Edit opens it.
    /// </summary>
    public interface IParameterController
    {
        string Name { get; }

        ImageSource Image { get; }

        void Edit();

        void Edit(ParameterIdentifier parameter);
    }
}
