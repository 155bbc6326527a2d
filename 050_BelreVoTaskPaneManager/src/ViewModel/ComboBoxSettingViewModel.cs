/*
 * Builds view models for settings dialogs: a combo box whose items are localized enum names, those
 * items with a visibility flag, and a color picker. SetDisplayFromEnum makes one item per distinct
 * enum value, with text looked up in the assembly's resources under TypeName_MemberName. The
 * constructors then set the selection from the current enum or bool value and keep it as the
 * default that SetSelectedItemToDefault returns to. Selection changes raise
 * SelectedComboBoxIndexChanged ahead of PropertyChanged.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Resources;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager.ViewModel;

/// <summary>
/// View model class for a single sidebar setting
/// </summary>
public class SettingItemViewModel : ViewModelBase
{
    public string Display { get; set; }

    private bool _isVisible = true;

    public bool IsVisible
    {
        get
        {
            return _isVisible;
        }
        set
        {
            if (value != _isVisible)
            {
                _isVisible = value;
                OnPropertyChanged("IsVisible");
            }
        }
    }

    public SettingItemViewModel(string displayItem)
    {
        Display = displayItem;
    }
}

public class ComboBoxSettingViewModel : ViewModelBase
{
    /// <summary>
    /// -1 means no selection, both before a constructor sets an index and when no item is visible.
    /// </summary>
    private const int InvalidComboBoxIndex = -1;
    
    private int _selectedComboBoxIndex = InvalidComboBoxIndex;

    protected static readonly ResourceManager TaskPaneResourceManager = new ResourceManager("BelreVo.TaskPane.Manager.Properties.Resources", Assembly.GetExecutingAssembly());
    /// <summary>
    /// Readonly, so only the constructors set it; it stays -1 if they throw before the assignment
    /// or the enum value is undefined.
    /// </summary>
    private readonly int _savedSelectedIndex = InvalidComboBoxIndex;

    protected void SetDisplayFromEnum(CultureInfo languageCultureInfo, Enum comboBoxEnum)
    {
        ObservableCollection<SettingItemViewModel> comboBoxItems = new ObservableCollection<SettingItemViewModel>();

        var type = comboBoxEnum.GetType();

        // One item per value, under the name that comes first (the panes' other names for a value
        // are not shown again); item i is looked up for member value i-1, which assumes values run
        // 0, 1, 2 and so on.
        var names = type.GetFields(BindingFlags.Public | BindingFlags.Static)
            .GroupBy(field => field.GetRawConstantValue()).Select(group => group.First().Name).ToList();
        for (int i = 1; i <= names.Count; i++)
        {
            var item = new SettingItemViewModel(""); //item.Display is set below.

            // Strips the namespace from the type's full name: for A.B.OnOff and member On the key
            // becomes OnOff_On.
            var name = comboBoxEnum.GetType().ToString();
            var lastIndex = name.LastIndexOf(".", StringComparison.Ordinal) + 1;
            name = name.Substring(lastIndex);
            var key = string.Format("{0}_{1}", name, names[i - 1]);
            item.Display = TaskPaneResourceManager.GetString(key, languageCultureInfo);
            comboBoxItems.Add(item);
        }

        ComboBoxItems = comboBoxItems;       
        // Inside the constructors the saved index is still -1 here, so this write equals the
        // backing field and raises nothing; the real index is set afterwards.
        SelectedComboBoxIndex = _savedSelectedIndex;
    }

    public ObservableCollection<SettingItemViewModel> ComboBoxItems { get; set; }

    public int SelectedComboBoxIndex
    {
        get
        {
            return _selectedComboBoxIndex;
        }
        set
        {
            if (value != _selectedComboBoxIndex)
            {
                _selectedComboBoxIndex = value;
                // The dedicated event fires first, so subscribed view models update before
                // bindings hear PropertyChanged.
                OnSelectedComboBoxIndexChanged("SelectedComboBoxIndex");
                OnPropertyChanged("SelectedComboBoxIndex");
            }
        }
    }

    public event PropertyChangedEventHandler SelectedComboBoxIndexChanged;

    private void OnSelectedComboBoxIndexChanged(string e)
    {
        if (SelectedComboBoxIndexChanged != null)
        {
            SelectedComboBoxIndexChanged(this, new PropertyChangedEventArgs(e));
        }
    }

    public void SetSelectedItemToDefault()
    {
        // Returns to the index saved at construction if that item is still visible; otherwise
        // picks the first visible one.
        if (ComboBoxItems[_savedSelectedIndex].IsVisible)
        {
            SelectedComboBoxIndex = _savedSelectedIndex;
            return;
        }
        SelectFirstVisibleItem();
    }

    /// <summary>
    /// This function is used to programatically set the selected index to the first
    /// visible combobox item
    /// </summary>
    public void SelectFirstVisibleItem()
    {
        // Clearing first leaves the selection at -1 when no item is visible; when one is,
        // listeners see two changes.
        SelectedComboBoxIndex = InvalidComboBoxIndex;

        for (int i = 0; i < ComboBoxItems.Count; i++)
        {
            if (ComboBoxItems[i].IsVisible)
            {
                SelectedComboBoxIndex = i;
                return;
            }
        }
    }

    public ComboBoxSettingViewModel(CultureInfo languageCultureInfo, BoolDisplayMode displayMode, bool currentSetting)
    {
        try
        {
            ComboBoxItems = new ObservableCollection<SettingItemViewModel>();

            if (displayMode == BoolDisplayMode.OnOffMode)
            {
                SetDisplayFromEnum(languageCultureInfo, OnOff.Off);
                // Assigned to the field directly, so construction raises no change events.
                _selectedComboBoxIndex = currentSetting ? (int)OnOff.On : (int)OnOff.Off;
            }
            else // Default to YesNoMode.
            {
                SetDisplayFromEnum(languageCultureInfo, YesNo.Yes);
                _selectedComboBoxIndex = currentSetting ? (int)YesNo.Yes : (int)YesNo.No;
            }

            _savedSelectedIndex = _selectedComboBoxIndex; // Save off the default to reference in bottom right corner buttons.
        }
        catch (Exception ex)
        {
            // Failures are logged rather than thrown, leaving whatever items and index were set
            // before the error.
            TPLogger.Error(ex);
        }
    }

    public ComboBoxSettingViewModel(CultureInfo languageCultureInfo, Enum comboBoxEnum)
    {
        try
        {
            ComboBoxItems = new ObservableCollection<SettingItemViewModel>();

            SetDisplayFromEnum(languageCultureInfo, comboBoxEnum);

            // Round-trips the value through its name; a value with no defined member fails
            // IsDefined and the index stays -1.
            object parsedValue = Enum.Parse(comboBoxEnum.GetType(), comboBoxEnum.ToString());

            if (Enum.IsDefined(comboBoxEnum.GetType(), parsedValue))
            {
                // The enum value itself is the index, so a member with value 2 selects the third
                // item.
                _selectedComboBoxIndex = (int)parsedValue;
            }

            _savedSelectedIndex = _selectedComboBoxIndex; // Save off the default to reference in bottom right corner buttons.
        }
        catch (Exception ex)
        {
            TPLogger.Error(ex);
        }
    }

    protected override void OnDispose()
    {
        foreach (var item in ComboBoxItems)
        {
            item.Dispose();
        }

        base.OnDispose();
    }
}

public class ColorSelectorViewModel : ViewModelBase
{
    public Color Color { get; private set; }

    public ColorSelectorViewModel(int colorAsInt)
    {
        // The int is packed ARGB: 0xFF0000FF gives alpha 255 and blue 255 with red and green 0.
        Color = Color.FromArgb(colorAsInt);
    }

    public System.Windows.Media.SolidColorBrush Brush
    {
        get
        {
            // A new brush is created on every read, copying the same four channels into a WPF
            // color.
            return new System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B));
        }
    }

    public int ColorAsInt
    {
        get { return Color.ToArgb(); }
    }

    public void SetColorThroughDialog()
    {
        System.Windows.Forms.ColorDialog colorPicker = new System.Windows.Forms.ColorDialog();
        colorPicker.AllowFullOpen = true;

        // Cancelling the dialog leaves the color and its notifications untouched.
        if (colorPicker.ShowDialog() != System.Windows.Forms.DialogResult.OK)
        {
            return;
        }

        Color = colorPicker.Color;
        OnPropertyChanged("Color");
        OnPropertyChanged("Brush");
    }
}
