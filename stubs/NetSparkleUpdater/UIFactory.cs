// Stand-in for the NetSparkleUpdater framework (see SparkleUpdater.cs): its WPF windows, built in
// code: the list of newer versions with Install, and the messages of a check made at the user's
// request.
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using NetSparkleUpdater.Interfaces;

namespace NetSparkleUpdater.UI.WPF
{
    /// <summary>
    /// Builds the update windows in code and shows each one modally with ShowDialog. In the list of
    /// newer versions the first is preselected, and Install awaits updater.InstallUpdate: on
    /// success the window closes, and on an exception the window shows its message and enables the
    /// button again. RunOnMainThread posts to the WPF application's dispatcher when there is one;
    /// otherwise RunOnOwnThread starts a background STA thread, which WPF windows need.
    /// </summary>
    public class UIFactory : IUIFactory
    {
        private readonly ImageSource _icon;

        public UIFactory(ImageSource icon)
        {
            _icon = icon;
        }

        /// <summary>Applied to every window this factory makes, once it is built.</summary>
        public Action<Window> ProcessWindowAfterInit { get; set; }

        public void ShowUpdateAvailable(SparkleUpdater updater, List<AppCastItem> updates)
        {
            var list = new ListBox { Height = 120, Margin = new Thickness(0, 6, 0, 6) };
            foreach (var item in updates)
                list.Items.Add(new ListBoxItem { Content = $"Version {item.AppVersion}{(item.IsBeta ? " (beta)" : "")}", Tag = item });
            list.SelectedIndex = 0;
            var status = new TextBlock { TextWrapping = TextWrapping.Wrap };
            var install = new Button { Content = "Install", IsDefault = true, MinWidth = 75, Margin = new Thickness(0, 0, 6, 0) };
            var later = new Button { Content = "Later", IsCancel = true, MinWidth = 75 };
            var window = MakeWindow("Software Update", "A new version is available:", list, status, Buttons(install, later));
            install.Click += async (s, e) =>
            {
                install.IsEnabled = false;
                status.Text = "Downloading...";
                try
                {
                    await updater.InstallUpdate((AppCastItem)((ListBoxItem)list.SelectedItem).Tag);
                    window.Close();
                }
                catch (Exception ex)
                {
                    status.Text = ex.Message;
                    install.IsEnabled = true;
                }
            };
            window.ShowDialog();
        }

        public void ShowVersionIsUpToDate(Version installed) =>
            MakeWindow("Software Update", $"You have the latest version ({installed}).", Buttons(new Button { Content = "OK", IsCancel = true, MinWidth = 75 })).ShowDialog();

        public void ShowCannotDownloadAppcast(string appCastUrl, string message) =>
            MakeWindow("Software Update", $"The update information could not be read from {appCastUrl}: {message}", Buttons(new Button { Content = "OK", IsCancel = true, MinWidth = 75 })).ShowDialog();

        private static Panel Buttons(params Button[] buttons)
        {
            var panel = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            foreach (var b in buttons) panel.Children.Add(b);
            return panel;
        }

        private Window MakeWindow(string title, string text, params UIElement[] parts)
        {
            var panel = new StackPanel { Margin = new Thickness(10) };
            panel.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap });
            foreach (var part in parts) panel.Children.Add(part);
            var window = new Window
            {
                Title = title, Content = panel, Icon = _icon, Width = 380, SizeToContent = SizeToContent.Height,
                ResizeMode = ResizeMode.NoResize, WindowStartupLocation = WindowStartupLocation.CenterScreen, Topmost = true,
            };
            ProcessWindowAfterInit?.Invoke(window);
            return window;
        }

        internal static void RunOnMainThread(Action show)
        {
            var dispatcher = Application.Current?.Dispatcher;
            if (dispatcher == null) RunOnOwnThread(show);
            else dispatcher.InvokeAsync(show);
        }

        internal static void RunOnOwnThread(Action show)
        {
            var thread = new Thread(() => show()) { IsBackground = true };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }
    }
}
