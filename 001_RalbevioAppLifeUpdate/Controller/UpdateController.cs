using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace Ralbevio.AppLife.Update.Controller
{
    /// <summary>
    /// Checks an update location for updates, downloads, validates and applies them. The
    /// asynchronous operations raise their events on the thread that started them (the UI thread).
    /// </summary>
    public class UpdateController : Component
    {
        private Version mVersion;
        private volatile bool mCancelPending;
        private string mDownloadedFile;

        public UpdateController()
        {
        }

        public UpdateController(IContainer container)
        {
            container.Add(this);
        }

        public event EventHandler<CheckForUpdateCompletedEventArgs> CheckForUpdateCompleted;

        public event EventHandler<DownloadUpdateProgressChangedEventArgs> DownloadUpdateProgressChanged;

        public event AsyncCompletedEventHandler DownloadUpdateCompleted;

        public Guid ApplicationId { get; set; }

        public bool BypassProxyOnLocal { get; set; }

        /// <summary>The public key (RSA key XML) that update packages must be signed with.</summary>
        public string PublicKeyToken { get; set; }

        /// <summary>The folder or http(s) address of the update location.</summary>
        public string UpdateLocation { get; set; }

        /// <summary>When true, <see cref="Version"/> is the version of the host (entry) assembly.</summary>
        public bool UseHostAssemblyVersion { get; set; }

        /// <summary>The version of the application that is to be updated.</summary>
        public Version Version
        {
            get => UseHostAssemblyVersion ? Assembly.GetEntryAssembly().GetName().Version : mVersion;
            set => mVersion = value;
        }

        public bool IsBusy { get; private set; }

        /// <summary>The update found by the last check; null when none was found.</summary>
        public UpdateInfo CurrentUpdate { get; private set; }

        public string NoUpdateDisplayText => "No update is available for version " + Version + ".";

        /// <summary>The folder the application's files are in.</summary>
        public string ApplicationDirectory { get; set; } = AppDomain.CurrentDomain.BaseDirectory;

        public void CancelAsync()
        {
            mCancelPending = true;
        }

        /// <summary>
        /// Looks for the newest published update of normal availability that is newer than
        /// <see cref="Version"/> and whose targets fit it.
        /// </summary>
        public void CheckForUpdateAsync()
        {
            run(operation =>
            {
                Version current = Version;
                UpdateInfo[] newer = UpdateList.Read(UpdateLocation).Updates
                    .Where(update => !update.IsTest && (update.Version > current))
                    .OrderBy(update => update.Version).ToArray();
                UpdateInfo found = newer.LastOrDefault(update => update.Fits(current));
                if (found is not null)
                {
                    found.HistoricalSummary = string.Join(Environment.NewLine + Environment.NewLine,
                        newer.Where(update => update.Version <= found.Version).Reverse().Select(update => update.Version + ": " + update.Summary));
                }

                CurrentUpdate = found;
                return found is not null;
            }, (result, error, cancelled) => CheckForUpdateCompleted?.Invoke(this, new CheckForUpdateCompletedEventArgs(result, error, cancelled)));
        }

        /// <summary>Copies the package of <see cref="CurrentUpdate"/> into a local download folder.</summary>
        public void DownloadUpdateAsync()
        {
            UpdateInfo update = CurrentUpdate ?? throw new InvalidOperationException("No update was found to download.");
            mDownloadedFile = null;
            run(operation =>
            {
                string folder = Path.Combine(Path.GetTempPath(), "AppLifeUpdate", ApplicationId.ToString());
                Directory.CreateDirectory(folder);
                string file = Path.Combine(folder, update.Package);
                using (Stream source = UpdateList.OpenFile(UpdateLocation, update.Package))
                using (Stream target = File.Create(file))
                {
                    long length = source.CanSeek ? source.Length : 0;
                    byte[] buffer = new byte[16384];
                    int read;
                    while (!mCancelPending && (read = source.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        target.Write(buffer, 0, read);
                        int percentage = length > 0 ? (int)(target.Length * 100 / length) : 0;
                        operation.Post(_ => DownloadUpdateProgressChanged?.Invoke(this, new DownloadUpdateProgressChangedEventArgs(percentage)), null);
                    }
                }

                mDownloadedFile = mCancelPending ? null : file;
                return true;
            }, (result, error, cancelled) => DownloadUpdateCompleted?.Invoke(this, new AsyncCompletedEventArgs(error, cancelled, null)));
        }

        /// <summary>True when the downloaded package is signed with <see cref="PublicKeyToken"/>.</summary>
        public bool ValidateUpdate()
        {
            return (mDownloadedFile is not null) && CurrentUpdate.IsSignedPackage(File.ReadAllBytes(mDownloadedFile), PublicKeyToken);
        }

        /// <summary>Carries out the downloaded package's actions on <see cref="ApplicationDirectory"/>.</summary>
        public void ApplyUpdate()
        {
            try
            {
                UpdatePackage.Apply(mDownloadedFile ?? throw new InvalidOperationException("No update was downloaded."), ApplicationDirectory);
            }
            catch (Exception ex)
            {
                throw new UpdateException("The update could not be applied: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Runs <paramref name="work"/> on a worker thread and reports its end through
        /// <paramref name="completed"/> on the calling thread's synchronization context.
        /// </summary>
        private void run(Func<AsyncOperation, bool> work, Action<bool, Exception, bool> completed)
        {
            if (IsBusy)
            {
                throw new InvalidOperationException("The update controller is busy.");
            }

            IsBusy = true;
            mCancelPending = false;
            AsyncOperation operation = AsyncOperationManager.CreateOperation(null);
            ThreadPool.QueueUserWorkItem(_ =>
            {
                bool result = false;
                Exception error = null;
                try
                {
                    result = work(operation);
                }
                catch (Exception ex)
                {
                    error = ex;
                }

                operation.PostOperationCompleted(__ =>
                {
                    IsBusy = false;
                    completed(result && !mCancelPending, mCancelPending ? null : error, mCancelPending);
                }, null);
            });
        }
    }

    public class CheckForUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        public CheckForUpdateCompletedEventArgs(bool result, Exception error, bool cancelled) : base(error, cancelled, null)
        {
            Result = result;
        }

        /// <summary>True when an update was found.</summary>
        public bool Result { get; }
    }

    public class DownloadUpdateProgressChangedEventArgs : ProgressChangedEventArgs
    {
        public DownloadUpdateProgressChangedEventArgs(int progressPercentage) : base(progressPercentage, null)
        {
        }
    }
}
