/*
 * Fills a DemoRepository with every demo page type, along with its display name and category
 * string. The repository keeps the order in which demos were added. The view model loads and
 * selects the first entry at start-up, so moving these calls changes both the list order and which
 * demo opens first.
 */
namespace HDA
{
    public static class DemoRegistrar
    {
        // We add the demos in this function, in the order in which they are listed.
        public static void RegisterDemos(DemoRepository repository)
        {
            // Only the Type is stored here, so no page is created yet. Each demo's constructor
            // runs only when that demo is first selected.
            repository.AddDemo(typeof(Demos.InstructionsDemo), "Instructions", "Help");
            repository.AddDemo(typeof(Demos.MarqueeThemeDemo), "Marquee Theming", "Theming");
            repository.AddDemo(typeof(Demos.CarbonThemeDemo), "Carbon Theming", "Theming");
            repository.AddDemo(typeof(Demos.QuartzThemeDemo), "Quartz Theming", "Theming");
            repository.AddDemo(typeof(Demos.HostApplicationSettingsDemo), "Host Application Settings", "Marquee Interaction");
            repository.AddDemo(typeof(Demos.ActivationDemo), "Activation", "Marquee Interaction");
            repository.AddDemo(typeof(Demos.LockedStateDemo), "Locked State Demo", "Marquee Interaction");
            repository.AddDemo(typeof(Demos.EffectsDemo), "Effects", "General");
            repository.AddDemo(typeof(Demos.MessageBoxExDemo), "Message Box Overloads", "General");
            repository.AddDemo(typeof(Demos.HtmlDialogDemo), "Html Dialog", "General");
            repository.AddDemo(typeof(Demos.ImageButtonDemo), "ImageButton Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.DropDownButtonDemo), "DropDownButton Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.SplitButtonDemo), "SplitButton Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.ExpandableTextBoxDemo), "ExpandableTextBox Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.InfoBoxDemo), "InfoBox Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.CollapsibleGridSplitterDemo), "CollapsibleGridSplitter Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.ConfirmationDialogsDemo), "Confirmation Dialogs Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.ComponentTabControlDemo), "ComponentTabControl Demo", "Custom Controls");
            repository.AddDemo(typeof(Demos.MultilinkDemo), "Multilink Demo", "Custom Controls");
			repository.AddDemo(typeof(Demos.NumericInputBoxDemo), "NumericInputBox Demo", "Custom Controls");
            // To add a demo, append a line here. The type must derive from FrameworkElement and
            // have a public parameterless constructor, because Demo.Load creates it with
            // Activator.CreateInstance and casts the result.
            repository.AddDemo(typeof(Demos.LoggingDemo), "Logging Demo", "Logging");
        }
    }
}
