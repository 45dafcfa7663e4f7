// Stand-in for Ookii.Dialogs.Wpf (progress and folder dialogs). The progress dialog runs its work on a background
// worker and keeps the texts it is given; the folder browser asks the user through the Windows Forms folder dialog.
// (VB callers that import the spelling Ookii.Dialogs.WPF reach this namespace too: VB names ignore case.)
using System;
using System.ComponentModel;
using System.Windows;

namespace Ookii.Dialogs.Wpf
{
    public enum ProgressBarStyle { None, ProgressBar, MarqueeProgressBar }

    public partial class ProgressDialog : Component
    {
        private readonly BackgroundWorker _worker = new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };

        public ProgressDialog()
        {
            _worker.DoWork += (s, e) => DoWork?.Invoke(this, e);
            _worker.RunWorkerCompleted += (s, e) => RunWorkerCompleted?.Invoke(this, e);
            _worker.ProgressChanged += (s, e) => ProgressChanged?.Invoke(this, e);
        }

        public ProgressDialog(IContainer container) : this() { container?.Add(this); }

        public event DoWorkEventHandler DoWork;
        public event RunWorkerCompletedEventHandler RunWorkerCompleted;
        public event ProgressChangedEventHandler ProgressChanged;

        public string WindowTitle { get; set; } = string.Empty;
        public string Text { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string CancellationText { get; set; } = string.Empty;
        public bool MinimizeBox { get; set; } = true;
        public bool ShowCancelButton { get; set; } = true;
        public bool ShowTimeRemaining { get; set; }
        public bool UseCompactPathsForText { get; set; }
        public ProgressBarStyle ProgressBarStyle { get; set; } = ProgressBarStyle.ProgressBar;
        public int Value { get; private set; }

        public bool IsBusy { get { return _worker.IsBusy; } }
        public bool CancellationPending { get { return _worker.CancellationPending; } }

        /// <summary>Starts the work; the method returns at once and RunWorkerCompleted tells when it ends.</summary>
        public void Show() { Show(null); }
        public void Show(object argument) { _worker.RunWorkerAsync(argument); }
        public void ShowDialog() { Show(null); }
        public void ShowDialog(Window owner) { Show(null); }
        public void ShowDialog(Window owner, object argument) { Show(argument); }

        public void ReportProgress(int percentProgress) { ReportProgress(percentProgress, null, null, null); }
        public void ReportProgress(int percentProgress, string text, string description) { ReportProgress(percentProgress, text, description, null); }
        public void ReportProgress(int percentProgress, string text, string description, object userState)
        {
            Value = percentProgress;
            if (text != null) Text = text;
            if (description != null) Description = description;
            _worker.ReportProgress(percentProgress, userState);
        }

        /// <summary>Asks the work to stop (what the Cancel button does).</summary>
        public void Cancel() { _worker.CancelAsync(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _worker.Dispose();
            base.Dispose(disposing);
        }
    }

    public partial class VistaFolderBrowserDialog
    {
        public string Description { get; set; } = string.Empty;
        public bool UseDescriptionForTitle { get; set; }
        public string SelectedPath { get; set; } = string.Empty;
        public bool ShowNewFolderButton { get; set; } = true;
        public Environment.SpecialFolder RootFolder { get; set; } = Environment.SpecialFolder.Desktop;
        public bool Multiselect { get; set; }

        public bool? ShowDialog() { return ShowDialog(null); }

        /// <summary>Lets the user pick a folder; true with SelectedPath set when one was picked.</summary>
        public bool? ShowDialog(Window owner)
        {
            using (var dlg = new System.Windows.Forms.FolderBrowserDialog
            {
                Description = Description,
                SelectedPath = SelectedPath,
                ShowNewFolderButton = ShowNewFolderButton,
                RootFolder = RootFolder
            })
            {
                if (dlg.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                SelectedPath = dlg.SelectedPath;
                return true;
            }
        }
    }
}
