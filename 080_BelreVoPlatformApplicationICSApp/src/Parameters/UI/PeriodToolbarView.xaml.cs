using BelreVo.Platform.Presentation;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Interaction logic for PeriodToolbarView.xaml
/// </summary>
public class PeriodToolbarView : UserControl, System.Windows.Markup.IComponentConnector
{
	[SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
	internal DropDownButton PeriodButton;

	private bool _contentLoaded;

	/// <summary>
	/// Initializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Application.Parameters.UI.PeriodToolbarView" /> class.
	/// </summary>
	public PeriodToolbarView()
	{
		InitializeComponent();
	}

	/// <summary>InitializeComponent</summary>
	[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
	[DebuggerNonUserCode]
	public void InitializeComponent()
	{
		if (_contentLoaded)
		{
			return;
		}
		_contentLoaded = true;
		Uri resourceLocater = new Uri("/ICS_Application;component/parameters/ui/periodtoolbarview.xaml", UriKind.Relative);
		System.Windows.Application.LoadComponent(this, resourceLocater);
	}

	[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
	[SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
	[DebuggerNonUserCode]
	internal Delegate _CreateDelegate(Type delegateType, string handler)
	{
		return Delegate.CreateDelegate(delegateType, this, handler);
	}

	[SuppressMessage("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")]
	[SuppressMessage("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes")]
	[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
	[SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
	[DebuggerNonUserCode]
	[EditorBrowsable(EditorBrowsableState.Never)]
	void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
	{
		if (connectionId == 1)
		{
			PeriodButton = (DropDownButton)target;
		}
		else
		{
			_contentLoaded = true;
		}
	}
}
