/*
 * WPF user control with a main button showing a label, detail text and image, plus two optional
 * action buttons. Every setting is a dependency property, and the constructor makes the control
 * itself the main button's data context so inner bindings resolve against these properties. The
 * focus handlers derive ShowActionStack from ShowAction and ShowAlternateAction while the main
 * button is focused. Clicks on the main button and on each action button are re-raised as three
 * separate bubbling routed events owned by this control, so consumers can tell which part was
 * pressed.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    public partial class SettingsButton : UserControl
    {
        /// <summary>
        /// The name passed to Register must match the CLR wrapper below for XAML and bindings to
        /// find it; the default is an empty string rather than null.
        /// </summary>
        public static readonly DependencyProperty LabelProperty =
            DependencyProperty.Register("Label", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        public static readonly DependencyProperty LabelDetailProperty =
            DependencyProperty.Register("LabelDetail", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        public static readonly DependencyProperty IdentifierProperty =
            DependencyProperty.Register("Identifier", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        /// <summary>
        /// Defaults to true, so the primary action counts as available unless turned off, whereas
        /// the alternate action below defaults to false.
        /// </summary>
        public static readonly DependencyProperty ShowActionProperty =
            DependencyProperty.Register("ShowAction", typeof(bool), typeof(SettingsButton),
                                    new PropertyMetadata(true));

        public static readonly DependencyProperty ShowAlternateActionProperty =
            DependencyProperty.Register("ShowAlternateAction", typeof(bool), typeof(SettingsButton),
                                    new PropertyMetadata(false));

        public static readonly DependencyProperty ImageSourceProperty =
            DependencyProperty.Register("ImageSource", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        /// <summary>
        /// Derived state: the focus handlers overwrite it on every focus change, so a value set
        /// from outside lasts only until then.
        /// </summary>
        public static readonly DependencyProperty ShowActionStackProperty =
            DependencyProperty.Register("ShowActionStack", typeof(bool), typeof(SettingsButton),
                                    new PropertyMetadata(false));

        public static readonly DependencyProperty ActionContentProperty =
            DependencyProperty.Register("ActionContent", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        public static readonly DependencyProperty AlternateActionContentProperty =
            DependencyProperty.Register("AlternateActionContent", typeof(string), typeof(SettingsButton),
                                    new PropertyMetadata(""));

        /// <summary>
        /// The wrapper only calls GetValue and SetValue; WPF bindings and styles bypass it, so
        /// logic added to a setter would not run for bound values.
        /// </summary>
        public string Label
        {
            get { return (string)GetValue(LabelProperty); }
            set { SetValue(LabelProperty, value); }
        }

        public string LabelDetail
        {
            get { return (string)GetValue(LabelDetailProperty); }
            set { SetValue(LabelDetailProperty, value); }
        }

        public string Identifier
        {
            get { return (string)GetValue(IdentifierProperty); }
            set { SetValue(IdentifierProperty, value); }
        }

        public bool ShowAction
        {
            get { return (bool)GetValue(ShowActionProperty); }
            set { SetValue(ShowActionProperty, value); }
        }

        public bool ShowAlternateAction
        {
            get { return (bool)GetValue(ShowAlternateActionProperty); }
            set { SetValue(ShowAlternateActionProperty, value); }
        }

        public string ImageSource
        {
            get { return (string)GetValue(ImageSourceProperty); }
            set { SetValue(ImageSourceProperty, value); }
        }

        public bool ShowActionStack
        {
            get { return (bool)GetValue(ShowActionStackProperty); }
            set { SetValue(ShowActionStackProperty, value); }
        }

        public string ActionContent
        {
            get { return (string)GetValue(ActionContentProperty); }
            set { SetValue(ActionContentProperty, value); }
        }

        public string AlternateActionContent
        {
            get { return (string)GetValue(AlternateActionContentProperty); }
            set { SetValue(AlternateActionContentProperty, value); }
        }

        // Create a custom routed event
        public static readonly RoutedEvent ActionButtonEvent = EventManager.RegisterRoutedEvent(
            "ActionButtonClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SettingsButton));

        // Create a custom routed event
        public static readonly RoutedEvent AlternateActionButtonEvent = EventManager.RegisterRoutedEvent(
            "AlternateActionButtonClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SettingsButton));

        // Create a custom routed event
        public static readonly RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent(
            "Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SettingsButton));

        // Provide CLR accessors for the event
        public event RoutedEventHandler ActionButtonClick
        {
            // Handlers go into the routed event system, so they also receive ActionButtonClick
            // events that bubble up from nested SettingsButton instances.
            add { AddHandler(ActionButtonEvent, value); }
            remove { RemoveHandler(ActionButtonEvent, value); }
        }

        // Provide CLR accessors for the event
        public event RoutedEventHandler AlternateActionButtonClick
        {
            add { AddHandler(AlternateActionButtonEvent, value); }
            remove { RemoveHandler(AlternateActionButtonEvent, value); }
        }

        // Provide CLR accessors for the event
        public event RoutedEventHandler Click
        {
            // This is the control's own Click event, separate from the inner MainButton's Click;
            // because it bubbles, ancestors can handle it as well.
            add { AddHandler(ClickEvent, value); }
            remove { RemoveHandler(ClickEvent, value); }
        }

        public SettingsButton()
        {
            // Must run first, because MainButton is created by the XAML loading and would be null
            // before it.
            InitializeComponent();
            // Makes bindings inside MainButton read this control's dependency properties instead
            // of whatever DataContext the control inherits from its parent.
            MainButton.DataContext = this;
        }

        /// <summary>
        /// Example: ShowAction false and ShowAlternateAction true yields ShowActionStack true; with
        /// both false it stays false even while focused.
        /// </summary>
        private void MainButton_GotFocus(object sender, RoutedEventArgs e)
        {
            // If we get focus and we have any actions to show, show them
            ShowActionStack = (ShowAction || ShowAlternateAction);
        }

        private void MainButton_LostFocus(object sender, RoutedEventArgs e)
        {
            // Cleared on any focus loss regardless of the action settings.
            ShowActionStack = false;
        }

        /// <summary>
        /// The inner Click is marked handled so it does not bubble into MainButton. Consumers
        /// should subscribe to ActionButtonClick to tell the two apart.
        /// </summary>
        private void ActionButton_Click(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            // Raise our custom event for any consumers watching for it
            RaiseEvent(new RoutedEventArgs(ActionButtonEvent));
        }

        /// <summary>
        /// Works like ActionButton_Click for the alternate action: the inner click stops here and
        /// AlternateActionButtonClick is raised from this control instead.
        /// </summary>
        private void AlternateActionButton_Click(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            // Raise our custom event for any consumers watching for it
            RaiseEvent(new RoutedEventArgs(AlternateActionButtonEvent));
        }

        private void RaiseClickEvent()
        {
            // RaiseEvent fills in this control as the source, so handlers see the SettingsButton
            // rather than the inner button as e.Source.
            RoutedEventArgs newEventArgs = new RoutedEventArgs(SettingsButton.ClickEvent);
            RaiseEvent(newEventArgs);
        }

        private void MainButton_Click(object sender, RoutedEventArgs e)
        {
            // Unlike the action handlers, this leaves the inner click unhandled, so it keeps
            // bubbling alongside the new Click event.
            RaiseClickEvent();
        }
    }
}
