/*
 * Behavior that makes an element render view models through a view factory. For each view model
 * type the factory reports, it puts an implicit DataTemplate into a private resource dictionary,
 * which is merged into the element's resources while the behavior is attached. Each template holds
 * a ContentPresenter whose content is the data item passed through a converter; the converter asks
 * the factory for a view in the current ViewContext. Changing ViewFactory replaces the templates
 * for the old factory's types with templates for the new factory's types.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Interactivity;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Application.Converters;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class ViewTemplateGeneratorBehavior : Behavior<FrameworkElement>
    {
        public static readonly DependencyProperty ViewFactoryProperty =
            DependencyProperty.Register("ViewFactory", typeof(IViewFactory), typeof(ViewTemplateGeneratorBehavior),
                new FrameworkPropertyMetadata((s, e) => ((ViewTemplateGeneratorBehavior)s).OnViewFactoryChanged(e)));

        public static readonly DependencyProperty ViewContextProperty =
            DependencyProperty.Register("ViewContext", typeof(string), typeof(ViewTemplateGeneratorBehavior),
                new PropertyMetadata("ViewGeneration.DefaultContext"));

        /// <summary>
        /// Created once per behavior. Templates are added and removed here whether or not the
        /// behavior is attached; attaching only merges the dictionary in or out.
        /// </summary>
        private readonly ResourceDictionary _dictionary;
        private readonly IValueConverter _viewGenerator;

        public IViewFactory ViewFactory
        {
            get { return (IViewFactory)GetValue(ViewFactoryProperty); }
            set { SetValue(ViewFactoryProperty, value); }
        }

        public string ViewContext
        {
            get { return (string)GetValue(ViewContextProperty); }
            set { SetValue(ViewContextProperty, value); }
        }

        public ViewTemplateGeneratorBehavior()
        {
            _dictionary = new ResourceDictionary();
            // A single converter shared by every template, so each data item is turned into a view
            // by GenerateView at binding time.
            _viewGenerator = DelegateConverter.Create<object, Visual>(GenerateView);
        }

        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.Resources.MergedDictionaries.Add(_dictionary);
        }

        protected override void OnDetaching()
        {
            AssociatedObject.Resources.MergedDictionaries.Remove(_dictionary);
            base.OnDetaching();
        }

        private Visual GenerateView(object viewModel)
        {
            if (ViewFactory == null)
            {
                // With no factory an empty FrameworkElement is returned, so the presenter shows an
                // empty element.
                return new FrameworkElement();
            }
            // ViewContext is read at conversion time, so existing templates use a changed context
            // the next time their content is converted.
            return ViewFactory.CreateView(viewModel, ViewContext);
        }

        private void OnViewFactoryChanged(DependencyPropertyChangedEventArgs e)
        {
            IViewFactory oldViewFactory = (IViewFactory)e.OldValue;
            IViewFactory newViewFactory = (IViewFactory)e.NewValue;
            if (oldViewFactory != null)
            {
                // The old factory's type list is queried again here, and only templates for the
                // types it reports now are removed.
                RemoveTemplates(oldViewFactory.ViewModelTypes);
            }
            if (newViewFactory != null)
            {
                AddTemplates(newViewFactory.ViewModelTypes);
            }
        }

        private void AddTemplates(IEnumerable<Type> viewModelTypes)
        {
            Contract.Requires(viewModelTypes != null);

            foreach (var viewModelType in viewModelTypes)
            {
                // Keying the template by type makes it an implicit template, picked up for content
                // of that type within the element's resource scope.
                _dictionary.Add(new DataTemplateKey(viewModelType), CreateTemplate(viewModelType));
            }
        }

        private DataTemplate CreateTemplate(Type viewModelType)
        {
            Contract.Requires(viewModelType != null);

            var template = new DataTemplate(viewModelType);
            var presenter = new FrameworkElementFactory(typeof(ContentPresenter));
            // A Binding without a path binds to the data context, which inside the template is the
            // view model item itself, so the converter receives the view model.
            presenter.SetBinding(ContentPresenter.ContentProperty, new Binding { Converter = _viewGenerator });
            template.VisualTree = presenter;
            return template;
        }

        private void RemoveTemplates(IEnumerable<Type> viewModelTypes)
        {
            Contract.Requires(viewModelTypes != null);

            foreach (var viewModelType in viewModelTypes)
            {
                var key = new DataTemplateKey(viewModelType);
                _dictionary.Remove(key);
            }
        }
    }
}
