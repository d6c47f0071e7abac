// Stand-in for the NetSparkleUpdater framework, which no registry here serves: a small working
// updater written from BootStuff 6's calls.
//
// The feed (the "app cast") is this stand-in's own XML format:
//   <appcast>
//     <item version="6.1.0.0" beta="false" url="https://host/BootStuff6Setup.exe" signature="BASE64"/>
//   </appcast>
// "signature" is the DSA (SHA-1) signature of the downloaded file, checked by DSAChecker.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml.Linq;
using NetSparkleUpdater.Configurations;
using NetSparkleUpdater.Enums;
using NetSparkleUpdater.Events;
using NetSparkleUpdater.Interfaces;

namespace NetSparkleUpdater
{
    public delegate Task CancelEventHandlerAsync(object sender, CancelEventArgs e);
    public delegate Task CloseApplicationAsync();
    public delegate void UpdateDetected(object sender, UpdateDetectedEventArgs e);

    /// <summary>One version offered by the feed.</summary>
    public class AppCastItem
    {
        public string AppVersion { get; set; }
        public bool IsBeta { get; set; }
        public string DownloadLink { get; set; }
        public string DownloadSignature { get; set; }

        public Version Version => System.Version.TryParse(AppVersion, out var v) ? v : new Version(0, 0);
    }

    /// <summary>The result of a check: its status and the versions it found.</summary>
    public class UpdateInfo
    {
        public UpdateInfo(UpdateStatus status, List<AppCastItem> updates)
        {
            Status = status;
            Updates = updates ?? new List<AppCastItem>();
        }

        public UpdateStatus Status { get; }
        public List<AppCastItem> Updates { get; }
    }

    /// <summary>Checks the feed at AppCastUrl for versions newer than the running one, and installs one.</summary>
    public class SparkleUpdater : IDisposable
    {
        private readonly ISignatureVerifier _signatureVerifier;
        private List<AppCastItem> _latestUpdates = new List<AppCastItem>();
        private bool _disposed;

        public SparkleUpdater(string appCastUrl, ISignatureVerifier signatureVerifier)
        {
            AppCastUrl = appCastUrl;
            _signatureVerifier = signatureVerifier;
        }

        public string AppCastUrl { get; set; }
        public bool ShowsUIOnMainThread { get; set; } = true;
        public SecurityProtocolType SecurityProtocolType { get; set; } = SecurityProtocolType.Tls12;
        public IUIFactory UIFactory { get; set; }

        /// <summary>Where the updater keeps its state; the program sets it.</summary>
        public Configuration Configuration { get; set; }

        public event UpdateDetected UpdateDetected;
        public event CancelEventHandler PreparingToExit;
        public event CancelEventHandlerAsync PreparingToExitAsync;
        public event CloseApplicationAsync CloseApplicationAsync;

        /// <summary>Reads the whole feed: every item, and UpdateAvailable when one is newer than the running version.</summary>
        public async Task<UpdateInfo> CheckForUpdate()
        {
            if (_disposed) throw new ObjectDisposedException(nameof(SparkleUpdater));
            ServicePointManager.SecurityProtocol |= SecurityProtocolType;
            string feed;
            using (var client = new HttpClient { Timeout = TimeSpan.FromSeconds(30) })
                feed = await client.GetStringAsync(AppCastUrl).ConfigureAwait(false);
            var items = XDocument.Parse(feed).Descendants("item").Select(e => new AppCastItem
            {
                AppVersion = (string)e.Attribute("version"),
                IsBeta = (bool?)e.Attribute("beta") ?? false,
                DownloadLink = (string)e.Attribute("url"),
                DownloadSignature = (string)e.Attribute("signature"),
            }).ToList();
            Configuration.RecordCheck(DateTime.UtcNow);
            var installed = Configuration.InstalledVersion;
            var status = items.Any(i => i.Version > installed) ? UpdateStatus.UpdateAvailable : UpdateStatus.UpdateNotAvailable;
            return new UpdateInfo(status, items);
        }

        /// <summary>Checks without showing anything; newer versions raise UpdateDetected.</summary>
        public Task<UpdateInfo> CheckForUpdatesQuietly(bool ignoreSkippedVersions) => CheckForNewer(false);

        /// <summary>As CheckForUpdatesQuietly, and also tells the user when there is no update or the check failed.</summary>
        public Task<UpdateInfo> CheckForUpdatesAtUserRequest(bool ignoreSkippedVersions) => CheckForNewer(true);

        private async Task<UpdateInfo> CheckForNewer(bool tellUser)
        {
            UpdateInfo all;
            try
            {
                all = await CheckForUpdate().ConfigureAwait(false);
            }
            catch (Exception ex) when (!(ex is ObjectDisposedException))
            {
                if (tellUser) RunUI(() => UIFactory?.ShowCannotDownloadAppcast(AppCastUrl, ex.Message));
                return new UpdateInfo(UpdateStatus.CouldNotDetermine, null);
            }
            var installed = Configuration.InstalledVersion;
            var newer = all.Updates.Where(i => i.Version > installed).OrderByDescending(i => i.Version).ToList();
            _latestUpdates = newer;
            if (newer.Count == 0)
            {
                if (tellUser) RunUI(() => UIFactory?.ShowVersionIsUpToDate(installed));
                return new UpdateInfo(UpdateStatus.UpdateNotAvailable, newer);
            }
            UpdateDetected?.Invoke(this, new UpdateDetectedEventArgs());
            return new UpdateInfo(UpdateStatus.UpdateAvailable, newer);
        }

        /// <summary>Shows the newer versions found by the last check, with Install.</summary>
        public void ShowUpdateNeededUI(bool isUpdateAlreadyDownloaded)
        {
            var updates = _latestUpdates;
            if (UIFactory == null || updates.Count == 0) return;
            RunUI(() => UIFactory.ShowUpdateAvailable(this, updates));
        }

        /// <summary>Downloads the version, checks its signature, lets the app prepare and starts the installer.</summary>
        public async Task InstallUpdate(AppCastItem item)
        {
            byte[] file;
            using (var client = new HttpClient())
                file = await client.GetByteArrayAsync(item.DownloadLink).ConfigureAwait(false);
            if (_signatureVerifier == null || !_signatureVerifier.VerifySignature(item.DownloadSignature, file))
                throw new InvalidOperationException($"The download of version {item.AppVersion} has no valid signature, so it was not installed.");
            var name = System.IO.Path.GetFileName(new Uri(item.DownloadLink).LocalPath);
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), string.IsNullOrEmpty(name) ? "update.exe" : name);
            System.IO.File.WriteAllBytes(path, file);

            var cancel = new CancelEventArgs();
            PreparingToExit?.Invoke(this, cancel);
            if (cancel.Cancel) return;
            if (PreparingToExitAsync != null)
                foreach (CancelEventHandlerAsync handler in PreparingToExitAsync.GetInvocationList())
                    await handler(this, cancel);
            if (cancel.Cancel) return;

            System.Diagnostics.Process.Start(path);
            if (CloseApplicationAsync != null)
                foreach (CloseApplicationAsync handler in CloseApplicationAsync.GetInvocationList())
                    await handler();
        }

        private void RunUI(Action show)
        {
            if (ShowsUIOnMainThread) UI.WPF.UIFactory.RunOnMainThread(show);
            else UI.WPF.UIFactory.RunOnOwnThread(show);
        }

        public void Dispose() => _disposed = true;
    }
}

namespace NetSparkleUpdater.Enums
{
    public enum UpdateStatus { UpdateAvailable, UpdateNotAvailable, CouldNotDetermine }

    /// <summary>Strict: only a file with a valid signature, checked against a key, is accepted.</summary>
    public enum SecurityMode { Strict }
}

namespace NetSparkleUpdater.Events
{
    public class UpdateDetectedEventArgs : EventArgs
    {
    }
}

namespace NetSparkleUpdater.Interfaces
{
    public interface ISignatureVerifier
    {
        bool VerifySignature(string signature, byte[] data);
    }

    public interface IAssemblyAccessor
    {
        string AssemblyVersion { get; }
    }

    public interface IUIFactory
    {
        void ShowUpdateAvailable(SparkleUpdater updater, List<AppCastItem> updates);
        void ShowVersionIsUpToDate(Version installed);
        void ShowCannotDownloadAppcast(string appCastUrl, string message);
    }
}
