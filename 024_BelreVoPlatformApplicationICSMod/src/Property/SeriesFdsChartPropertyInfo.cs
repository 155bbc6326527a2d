using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    // Shared amongst properties that belong to the same "family".
    // Also contains general information about the family, such as whether
    // or not there is a corresponding stat property. etc.
    public class SeriesFdsChartPropertyInfo : ModelObject
    {
        private readonly ICS_State _state;
        public SeriesFdsChartPropertyInfo(ICS_State state, FdsChartPropertyDefinition def, bool editable)
        {
            // The contracts document non-null arguments; whether they are enforced depends on the
            // build's contract settings.
            Contract.Requires(state != null);
            Contract.Requires(def != null);

            _state = state;
            Format = new FdsChartPropertyFormat();

            Label = def;
            Editable = editable;
            _isStatEnabled = CreateProperty<bool>(IsEnabledPropertyName, false);
            _name = CreateProperty<string>(NamePropertyName, def.Name);
            // The name and stat name are copied from def when the info is constructed, while Id,
            // IdType and StatFormula keep reading from Label.
            _statName = CreateProperty<string>(StatNamePropertyName, def.StatName);
        }
        public FdsChartPropertyFormat Format {get; set;}
        public void SetChartDirty()
        {
            // There may be no chart yet, in which case nothing is marked dirty.
            if(_state.GetIcsChart() != null)
                _state.GetIcsChart().SetChartDirty();
        }
        
        // Methods/properties cascaded to the Source Wrapper 
        // so we dont need to know whether or not there is an underlying source.

        // Do not rely on SourceDefinition directly because there could be derivative values
        // that depend on it (i.e. IsStat, StatName, StatFormula), so everything
        // must go through this property.
        public FdsChartPropertyDefinition Label { get; private set; }

        #region Label Pass Through Properties
        public string Name { get { return this._name.Value; } }
        public static string NamePropertyName = "Name";
        private readonly ObservableProperty<string> _name;

        public string Id { get { return Label.SourceDefinition.CustomId; } }
        public FdsChartPropertyIdType IdType { get { return Label.SourceDefinition.Id; } }
        public FdsChartPropertyResultType ResulType { get { return Label.ResultType; } }
        public bool Editable { get; private set; }

        // Stat properties
        public bool IsStat { get { return !string.IsNullOrEmpty(Label.StatName); } }
        public string StatName { get { return _statName.Value; } }
        public static string StatNamePropertyName = "StatName";
        private readonly ObservableProperty<string> _statName;
        public string StatFormula { get { return Label.StatFormula; } }

        // Whether or not to reference the stat in our formula, rather than the non-stat.
        public bool IsStatEnabled
        {
            get 
            {
                return _isStatEnabled.Value;
            }
            set
            {
                _isStatEnabled.Value = value;              
            }
        }

        public static string IsEnabledPropertyName = "IsStatEnabled";
        private readonly ObservableProperty<bool> _isStatEnabled;
        #endregion
    }
}
