/*
 * Exposes a chart's currency parameter to the UI as one selected currency item plus two lists: a
 * fixed set of primary currencies and every other currency name. Items are cached per name, so the
 * selected item and the list entries for the same name are the same object. Picking an item writes
 * its code into the parameter through the Currency setter. Changes to the parameter's currency
 * raise change notifications for both Currency and CurrencyItem.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
  public class ChartCurrencyParameterViewModel : ParameterViewModel<ChartCurrencyParameter>
  {
    private readonly IServiceProvider _services;
    /// <summary>
    /// Cache of item view models keyed by currency name, filled on demand by GetCurrencyItem.
    /// </summary>
    private readonly IDictionary<string, ChartCurrencyItemViewModel> _currencyItems;
    private readonly Lazy<IEnumerable<CurrencyItemViewModel>> _secondaryCurrencies;

    public ChartCurrencyParameterViewModel(IServiceProvider services, ChartCurrencyParameter parameter)
      : base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
    {
      _services = services;
      _currencyItems = new Dictionary<string, ChartCurrencyItemViewModel>();
      // ToList materializes the secondary list once, so later reads reuse the same sequence.
      _secondaryCurrencies = new Lazy<IEnumerable<CurrencyItemViewModel>>(() => CreateSecondaryCurrencies().ToList());
      // The parameter's currency is shown as the selected item.
      parameter.ForwardProperty(this, p => p.Currency, v => v.Currency, OnPropertyChanged);
      parameter.ForwardProperty(this, p => p.Currency, v => v.CurrencyItem, OnPropertyChanged);
    }

    public string Currency
    {
      get { return Parameter.Currency; }
      set 
      { 
        Parameter.Currency = value;
        this.ApplyUnlessBatchingAsync();
      }
    }

    public CurrencyItemViewModel CurrencyItem
    {
      // The parameter stores a code, so it is converted to a name before the cached lookup.
      get { return GetCurrencyItem(CurrencyTools.GetNameFromCode(Parameter.Currency)); }
      set
      {
        // A null selection leaves the currency unchanged.
        if (value == null)
          return;
        this.Currency = value.Code;
      }
    }

    public IEnumerable<CurrencyItemViewModel> PrimaryCurrencies
    {
      get { return PrimaryCurrencyNames.Select(GetCurrencyItem); }
    }

    public IEnumerable<CurrencyItemViewModel> SecondaryCurrencies
    {
      get { return _secondaryCurrencies.Value; }
    }

    public ICommand SelectOtherCurrencyCommand
    {
      // Each read builds a new command instance.
      get { return new StrongRelayCommand(SelectOtherCurrency); }
    }

    private IEnumerable<ChartCurrencyItemViewModel> CreateSecondaryCurrencies()
    {
      // Except drops the primary names and also yields each remaining name only once.
      return CurrencyTools.GetAllCurrNames().Except(PrimaryCurrencyNames).Select(GetCurrencyItem);
    }

    private ChartCurrencyItemViewModel GetCurrencyItem(string name)
    {
      Contract.Requires(name != null);
      ChartCurrencyItemViewModel item;
      if (!_currencyItems.TryGetValue(name, out item))
      {
        // The item's code is derived back from the name, so the name must be known to
        // CurrencyTools.
        _currencyItems[name] = item = new ChartCurrencyItemViewModel(this, CurrencyTools.GetCodeFromName(name), name);
      }
      return item;
    }

    public void SelectOtherCurrency()
    {
      _services.GetServiceOrThrow<IMessenger>().Send(new ChartOptionsDialogMessage(Parameter.Chart, typeof(CurrencyTabViewModel)));
    }

    /// <summary>
    /// This order is the display order of PrimaryCurrencies, since Select preserves it.
    /// </summary>
    private static readonly ReadOnlyCollection<string> PrimaryCurrencyNames = Array.AsReadOnly(new[]
    {
      CurrencyTools.CurrNameLocal, 
      CurrencyTools.CurrNameEuro,
      CurrencyTools.CurrNameUSDollar,
      CurrencyTools.CurrNameBritishPound, 
      CurrencyTools.CurrNameCanadianDollar, 
      CurrencyTools.CurrNameJapaneseYen
    });
    
    private class ChartCurrencyItemViewModel : CurrencyItemViewModel
    {
      private ChartCurrencyParameterViewModel _parent;

      public ChartCurrencyItemViewModel(ChartCurrencyParameterViewModel parent, string code, string name)
        : base(code, name)
      {
        _parent = parent;
      }

      /// <summary>
      /// Routes through the parent's Currency setter, so the parameter is set and the apply is
      /// triggered.
      /// </summary>
      protected override void Apply()
      {
        _parent.Currency = Code;
      }
    }
  }
}
