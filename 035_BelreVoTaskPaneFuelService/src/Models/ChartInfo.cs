/*
 * Chart models: a chart company adds a color, label, reference and colored children to the basic
 * company info. Each data column raises PropertyChanged whenever a property is set, so bound views
 * can refresh, and can clone itself. ChartInfo gathers columns, companies, formulas, references
 * and the top and bottom property rows of one chart.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class ChartCompanyInfo : CompanyInfo
  {
    public int CompanyColor { get; set; }

    public string Label { get; set; }

    public string Reference { get; set; }

    public List<CompanyInfoChild> Children { get; set; }
  }

  /// <summary>
  /// Every setter stores the value and then raises PropertyChanged with the property's name, even
  /// when the new value equals the old one.
  /// </summary>
  public class ChartDataColumn : INotifyPropertyChanged, ICloneable
  {

    private ChartDataColumnType _columnType;
    private ChartDataAxis _dataAxis;
    private ObservableCollection<string> _dataElements;
    private string _columnID;
    private string _columnformula;
    private string _columnsymbol;

    /// <summary>
    /// DataElements starts empty; Clone iterates it, so replacing it with null through the setter
    /// makes Clone throw.
    /// </summary>
    public ChartDataColumn()
    {
      DataElements = new ObservableCollection<string>();
    }

    public ChartDataColumnType ColumnType
    {
      get { return _columnType; }
      set
      {
        _columnType = value;
        OnPropertyChanged("ColumnType");
      }
    }

    public ChartDataAxis DataAxis
    {
      get { return _dataAxis; }
      set
      {
        _dataAxis = value;
        OnPropertyChanged("DataAxis");
      }
    }

    public ObservableCollection<string> DataElements
    {
      get { return _dataElements; }
      set
      {
        _dataElements = value;
        OnPropertyChanged("DataElements");
      }
    }

    public string ColumnID
    {
      get { return _columnID; }
      set
      {
        _columnID = value;
        OnPropertyChanged("ColumnID");
      }
    }

    public string ColumnFormula
    {
      get { return _columnformula; }
      set
      {
        _columnformula = value;
        OnPropertyChanged("ColumnFormula");
      }
    }

    public string ColumnSymbol
    {
      get { return _columnsymbol; }
      set
      {
        _columnsymbol = value;
        OnPropertyChanged("ColumnSymbol");
      }
    }

    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Copying the event to a local first means a handler removed on another thread between the
    /// null check and the call cannot cause a null invocation; with no subscribers nothing happens.
    /// </summary>
    protected virtual void OnPropertyChanged(string propertyName)
    {
      PropertyChangedEventHandler handler = PropertyChanged;
      if (handler != null)
      {
        PropertyChangedEventArgs e = new PropertyChangedEventArgs(propertyName);
        handler(this, e);
      }
    }

    /// <summary>
    /// DataAxis and ColumnType are assigned as they are, ID and formula strings are copied with
    /// null kept as null, and each element goes into the clone's own collection, so later element
    /// changes in one column do not show in the other; elements must not be null, as string.Copy
    /// rejects null.
    /// </summary>
    public object Clone()
    {
      var newDataColumn = new ChartDataColumn
      {
        DataAxis = DataAxis,
        ColumnType = ColumnType,
        ColumnID = ColumnID == null ? null : string.Copy(ColumnID),
        ColumnFormula = ColumnFormula == null ? null : string.Copy(ColumnFormula)
      };
      foreach (var item in DataElements)
      {
        newDataColumn.DataElements.Add(string.Copy(item));
      }
      return newDataColumn;
    }
  }

  /// <summary>
  /// IsValid and TemplateVersion are plain values set by whoever fills this; nothing here computes
  /// them.
  /// </summary>
  public class ChartInfo
  {

    public bool IsValid { get; set; }

    public int TemplateVersion { get; set; }

    public List<ChartProperty> ChartTopProperties { get; set; }

    public List<ChartProperty> ChartBottomProperties { get; set; }

    public ObservableCollection<ChartDataColumn> ChartData { get; set; }

    public List<ChartCompanyInfo> ChartCompanies { get; set; }

    public List<FormulaInfo> ChartFormulas { get; set; }

    public List<DetailReference> ChartReferences { get; set; }
  }

  /// <summary>
  /// One labeled chart row with value, tooltip and reference; ChartInfo keeps separate top and
  /// bottom lists of these.
  /// </summary>
  public class ChartProperty
  {
    public string Label { get; set; }
    public string Value { get; set; }
    public string ToolTip { get; set; }
    public string Reference { get; set; }
  }
}
