// Stand-in for the Xceed WPF toolkit (Extended.Wpf.Toolkit), which no registry reached here serves:
// only the ButtonSpinner members the program calls (Content, Spin with SpinEventArgs.Direction).
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Xceed.Wpf.Toolkit
{
    public enum SpinDirection
    {
        Increase,
        Decrease
    }

    public class SpinEventArgs : RoutedEventArgs
    {
        public SpinEventArgs(SpinDirection direction)
        {
            Direction = direction;
        }

        public SpinDirection Direction { get; private set; }
    }

    /// <summary>
    /// Shows its Content beside an up and a down button; each click raises Spin with its direction.
    /// The spinner holds no value: the handlers of Spin change what the content shows.
    /// </summary>
    public class ButtonSpinner : ContentControl
    {
        public ButtonSpinner()
        {
            // The buttons dock on the right, the content fills the rest
            FrameworkElementFactory panel = new FrameworkElementFactory(typeof(DockPanel));

            FrameworkElementFactory buttons = new FrameworkElementFactory(typeof(StackPanel));
            buttons.SetValue(DockPanel.DockProperty, Dock.Right);
            buttons.AppendChild(SpinButton("\u25B2", SpinDirection.Increase));
            buttons.AppendChild(SpinButton("\u25BC", SpinDirection.Decrease));
            panel.AppendChild(buttons);

            FrameworkElementFactory content = new FrameworkElementFactory(typeof(ContentPresenter));
            content.SetBinding(ContentPresenter.ContentProperty, new Binding("Content") { RelativeSource = RelativeSource.TemplatedParent });
            content.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            content.SetValue(FrameworkElement.MarginProperty, new Thickness(2, 0, 2, 0));
            panel.AppendChild(content);

            Template = new ControlTemplate(typeof(ButtonSpinner)) { VisualTree = panel };
        }

        public event EventHandler<SpinEventArgs> Spin;

        protected virtual void OnSpin(SpinEventArgs e)
        {
            EventHandler<SpinEventArgs> handler = Spin;
            if (handler != null)
                handler(this, e);
        }

        private static FrameworkElementFactory SpinButton(string glyph, SpinDirection direction)
        {
            FrameworkElementFactory button = new FrameworkElementFactory(typeof(RepeatButton));
            button.SetValue(ContentControl.ContentProperty, glyph);
            button.SetValue(Control.FontSizeProperty, 7.0);
            button.SetValue(Control.PaddingProperty, new Thickness(2, 0, 2, 0));
            button.AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler((sender, e) =>
            {
                ButtonSpinner spinner = (sender as FrameworkElement).TemplatedParent as ButtonSpinner;
                if (spinner != null && spinner.IsEnabled)
                    spinner.OnSpin(new SpinEventArgs(direction));
            }));
            return button;
        }
    }
}
