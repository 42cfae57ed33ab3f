// Stand-in for the Xceed WPF toolkit (Extended.Wpf.Toolkit), which no registry reached here serves:
// only the DropDownButton members the program calls (Content, DropDownContent, IsOpen, Opened).
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Xceed.Wpf.Toolkit
{
    /// <summary>
    /// A button showing its Content; a click opens a popup holding DropDownContent.
    /// </summary>
    public class DropDownButton : ContentControl
    {
        public static readonly DependencyProperty DropDownContentProperty = DependencyProperty.Register(
            "DropDownContent", typeof(object), typeof(DropDownButton), new PropertyMetadata(null));

        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register(
            "IsOpen", typeof(bool), typeof(DropDownButton),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsOpenChanged));

        public static readonly RoutedEvent OpenedEvent = EventManager.RegisterRoutedEvent(
            "Opened", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownButton));

        public DropDownButton()
        {
            // A toggle button showing Content, and under it a popup showing DropDownContent;
            // both follow IsOpen
            FrameworkElementFactory grid = new FrameworkElementFactory(typeof(Grid));

            FrameworkElementFactory toggle = new FrameworkElementFactory(typeof(ToggleButton));
            toggle.SetBinding(ToggleButton.IsCheckedProperty, TemplatedParentBinding("IsOpen", BindingMode.TwoWay));
            toggle.SetValue(ToggleButton.PaddingProperty, new Thickness(3, 1, 3, 1));
            // While the popup is open a click on the button only closes it (the popup's own closing)
            Binding notOpen = TemplatedParentBinding("IsOpen", BindingMode.OneWay);
            notOpen.Converter = new NotConverter();
            toggle.SetBinding(UIElement.IsHitTestVisibleProperty, notOpen);
            FrameworkElementFactory content = new FrameworkElementFactory(typeof(ContentPresenter));
            content.SetBinding(ContentPresenter.ContentProperty, TemplatedParentBinding("Content", BindingMode.OneWay));
            toggle.AppendChild(content);
            grid.AppendChild(toggle);

            FrameworkElementFactory popup = new FrameworkElementFactory(typeof(Popup));
            popup.SetBinding(Popup.IsOpenProperty, TemplatedParentBinding("IsOpen", BindingMode.TwoWay));
            popup.SetValue(Popup.StaysOpenProperty, false);
            popup.SetValue(Popup.PlacementProperty, PlacementMode.Bottom);
            FrameworkElementFactory border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BackgroundProperty, SystemColors.MenuBrush);
            border.SetValue(Border.BorderBrushProperty, SystemColors.ActiveBorderBrush);
            border.SetValue(Border.BorderThicknessProperty, new Thickness(1));
            FrameworkElementFactory dropDown = new FrameworkElementFactory(typeof(ContentPresenter));
            dropDown.SetBinding(ContentPresenter.ContentProperty, TemplatedParentBinding("DropDownContent", BindingMode.OneWay));
            border.AppendChild(dropDown);
            popup.AppendChild(border);
            grid.AppendChild(popup);

            // The template is set as a local value in the constructor, so it overrides any
            // Template setter in a style; the toolkit's control takes its template from a theme
            // style, which a program style can replace.
            Template = new ControlTemplate(typeof(DropDownButton)) { VisualTree = grid };
        }

        public object DropDownContent
        {
            get { return GetValue(DropDownContentProperty); }
            set { SetValue(DropDownContentProperty, value); }
        }

        public bool IsOpen
        {
            get { return (bool)GetValue(IsOpenProperty); }
            set { SetValue(IsOpenProperty, value); }
        }

        public event RoutedEventHandler Opened
        {
            add { AddHandler(OpenedEvent, value); }
            remove { RemoveHandler(OpenedEvent, value); }
        }

        /// <summary>
        /// Only a change to true raises an event here; the toolkit's control also raises a Closed
        /// event when IsOpen turns false, and this stub has no such event.
        /// </summary>
        private static void OnIsOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
                ((DropDownButton)d).RaiseEvent(new RoutedEventArgs(OpenedEvent, d));
        }

        private class NotConverter : IValueConverter
        {
            public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
            {
                return !(bool)value;
            }

            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            {
                return !(bool)value;
            }
        }

        private static Binding TemplatedParentBinding(string path, BindingMode mode)
        {
            return new Binding(path) { RelativeSource = RelativeSource.TemplatedParent, Mode = mode };
        }
    }
}
