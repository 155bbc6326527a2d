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
/// Interaction logic for ChartDateSelectorView.xaml
/// </summary>
public class ChartDateSelectorView : UserControl, System.Windows.Markup.IComponentConnector
{
	private bool _contentLoaded;

	/// <summary>
	/// Initializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Application.Parameters.UI.ChartDateSelectorView" /> class.
	/// </summary>
	public ChartDateSelectorView()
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
		Uri resourceLocater = new Uri("/ICS_Application;component/parameters/ui/chartdateselectorview.xaml", UriKind.Relative);
		System.Windows.Application.LoadComponent(this, resourceLocater);
	}

	[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
	[DebuggerNonUserCode]
	[SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
	internal Delegate _CreateDelegate(Type delegateType, string handler)
	{
		return Delegate.CreateDelegate(delegateType, this, handler);
	}

	[SuppressMessage("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")]
	[SuppressMessage("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes")]
	[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
	[DebuggerNonUserCode]
	[SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
	[EditorBrowsable(EditorBrowsableState.Never)]
	void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
	{
		_contentLoaded = true;
	}
}
