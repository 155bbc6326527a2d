/*
 * Mutable name-value pair. The name is fixed at construction, while the value can be reassigned.
 */
namespace BelreVo.Utilities.Atlas.Settings
{
    public class Setting
    {
        public readonly string Name;
        public string Value;

        public Setting(string name, string value)
        {
            Name = name;
            Value = value;
        }
    }
}
