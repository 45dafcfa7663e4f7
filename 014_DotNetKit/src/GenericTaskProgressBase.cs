namespace DotNetKit
{
    using System;
    using System.ComponentModel;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Threading;

    /// <summary>
    /// Holds the latest text, percentage and cancel flag from reported updates, applying each
    /// update on the synchronization context captured when the instance was created.
    /// </summary>
    public abstract class GenericTaskProgressBase : MarshalByRefObject, IProgress<GenericTaskProgressBase.Update>, INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// Captured at construction; Report compares against it to decide between applying an
        /// update directly and posting it.
        /// </summary>
        private readonly SynchronizationContext context = SynchronizationContext.Current;

        private string text;

        private double? progressPercentage;

        private bool cancelable;

        internal GenericTaskProgressBase()
        {
            this.CancellationTokenSource = new CancellationTokenSource();
            this.CancellationToken = this.CancellationTokenSource.Token;
        }

        internal GenericTaskProgressBase(CancellationTokenSource parentCancellationTokenSource)
        {
            // Cancelling the parent source also cancels this one, but cancelling this one leaves
            // the parent untouched.
            this.CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(parentCancellationTokenSource.Token);
            this.CancellationToken = this.CancellationTokenSource.Token;
        }

        public event EventHandler<Update> ProgressChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        public CancellationToken CancellationToken { get; private set; }

        public CancellationTokenSource CancellationTokenSource { get; private set; }

        public string Text
        {
            get
            {
                return this.text;
            }

            private set
            {
                this.SetValue(ref this.text, value);
            }
        }

        public double? ProgressPercentage
        {
            get
            {
                return this.progressPercentage;
            }

            private set
            {
                this.SetValue(ref this.progressPercentage, value);
            }
        }

        public bool Cancelable
        {
            get
            {
                return this.cancelable;
            }

            private set
            {
                this.SetValue(ref this.cancelable, value);
            }
        }

        public bool IsCancellationRequested
        {
            get { return this.CancellationToken.IsCancellationRequested; }
        }

        /// <summary>
        /// Maps one sub-operation's percentage into its equal slice of the whole. Index 1 of 4 at
        /// 50% gives (1 + 0.5) * 100 / 4 = 37.5.
        /// </summary>
        public static Update Combine(Update update, int operationIndex, int operationCount)
        {
            if (update == null)
            {
                throw new ArgumentNullException("update");
            }

            if (operationCount < 1)
            {
                throw new ArgumentOutOfRangeException("operationCount");
            }

            if (operationIndex < 0 || operationIndex >= operationCount)
            {
                throw new ArgumentOutOfRangeException("operationIndex");
            }

            // Without a percentage there is nothing to scale, so the same instance is returned.
            if (!update.ProgressPercentage.HasValue)
            {
                return update;
            }

            // The clamp keeps the result within 0 to 100, which the Update setter requires.
            return new Update(
                update.Text,
                Math.Max(0, Math.Min((operationIndex + (update.ProgressPercentage.Value / 100)) * 100 / operationCount, 100)),
                update.Cancelable);
        }

        /// <summary>
        /// Averages the percentages of parallel sub-operations. The result is cancelable only when
        /// every input is cancelable.
        /// </summary>
        public static Update Combine(string text, Update[] updates)
        {
            if (updates == null)
            {
                throw new ArgumentNullException("updates");
            }

            // If any input lacks a percentage, the combined update has none either.
            if (updates.Any(i => !i.ProgressPercentage.HasValue))
            {
                return new Update(text, updates.All(i => i.Cancelable));
            }

            // For example, 20% and 60% combine to (20 + 60) / 2 = 40%.
            return new Update(text, Math.Max(0, Math.Min(updates.Sum(i => i.ProgressPercentage.Value) / updates.Length, 100)), updates.All(i => i.Cancelable));
        }

        public void Report(Update update)
        {
            if (update == null)
            {
                throw new ArgumentNullException("update");
            }

            // On the owning context, or when none was captured, the update is applied synchronously.
            // Otherwise it is posted, so properties and events change only on that context, and only
            // after Report returns.
            if (this.context == null || this.context == SynchronizationContext.Current)
            {
                this.OnUpdate(update);
            }
            else
            {
                this.context.Post(_ => this.OnUpdate(update), null);
            }
        }

        public void Report(string text)
        {
            this.Report(new Update(text));
        }

        public void Report(string text, bool cancelable)
        {
            this.Report(new Update(text, cancelable));
        }

        public void Report(string text, double progressPercentage)
        {
            this.Report(new Update(text, progressPercentage));
        }

        public void Report(string text, double progressPercentage, bool cancelable)
        {
            this.Report(new Update(text, progressPercentage, cancelable));
        }

        public void Cancel()
        {
            this.CancellationTokenSource.Cancel();
        }

        /// <summary>
        /// Only the token source is disposed; Cancel after this throws ObjectDisposedException.
        /// </summary>
        public void Dispose()
        {
            this.CancellationTokenSource.Dispose();
        }

        /// <summary>
        /// Properties are set before ProgressChanged is raised, so its handlers already see the new
        /// values.
        /// </summary>
        private void OnUpdate(Update update)
        {
            this.Text = update.Text;
            this.ProgressPercentage = update.ProgressPercentage;
            this.Cancelable = update.Cancelable;
            this.ProgressChanged.Raise(this, update);
        }

        /// <summary>
        /// Raises PropertyChanged only when the value differs. object.Equals compares nullable
        /// values by content, so an unchanged percentage raises nothing.
        /// </summary>
        private bool SetValue<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (propertyName == null)
            {
                throw new ArgumentNullException("propertyName");
            }

            if (!object.Equals(field, value))
            {
                field = value;
                this.PropertyChanged.Raise(this, propertyName);
                return true;
            }

            return false;
        }

        /// <summary>Represents a update.</summary>
        [Serializable]
        public sealed class Update
        {
            /// <summary>
            /// An update containing just (null, null).
            /// </summary>
            public static readonly Update Empty = new Update(null);

            private double? progressPercentage;

            /// <summary>
            /// Initializes a new instance of the <see cref="Update"/> class without progress percentage information.
            /// </summary>
            /// <param name="text">The update text; can be <c>null</c>.</param>
            public Update(string text)
            {
                this.Text = text;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="Update"/> class without progress percentage information.
            /// </summary>
            /// <param name="text">The update text; can be <c>null</c>.</param>
            /// <param name="cancelable">Indicates if task can be cancelled.</param>
            public Update(string text, bool cancelable)
            {
                this.Text = text;
                this.Cancelable = cancelable;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="Update"/> class with progress percentage information.
            /// </summary>
            /// <param name="text">The update text; can be <c>null</c>.</param>
            /// <param name="progressPercentage">The progress percentage.</param>
            public Update(string text, double progressPercentage)
            {
                this.Text = text;
                this.ProgressPercentage = progressPercentage;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="Update"/> class with progress percentage information.
            /// </summary>
            /// <param name="text">The update text; can be <c>null</c>.</param>
            /// <param name="progressPercentage">The progress percentage.</param>
            /// <param name="cancelable">Indicates if task can be cancelled.</param>
            public Update(string text, double progressPercentage, bool cancelable)
            {
                this.Text = text;
                this.ProgressPercentage = progressPercentage;
                this.Cancelable = cancelable;
            }

            /// <summary>Gets the update text.</summary>
            /// <value>The update text; can be <c>null</c>.</value>
            public string Text { get; private set; }

            /// <summary>
            /// Gets the progress percentage.
            /// </summary>
            /// <value>
            /// A value that represents the progress percentage; can be <c>null</c> if unknown.
            /// </value>
            public double? ProgressPercentage
            {
                get
                {
                    return this.progressPercentage;
                }

                private set
                {
                    // A null value passes this check because lifted comparisons with null are
                    // false. Both 0 and 100 are allowed.
                    if (value < 0 || value > 100)
                    {
                        throw new ArgumentOutOfRangeException("value");
                    }

                    this.progressPercentage = value;
                }
            }

            /// <summary>
            /// Gets a value indicating if the task can be cancelled.
            /// </summary>
            /// <value>
            /// A value indicating if the task can be cancelled.
            /// </value>
            public bool Cancelable { get; private set; }
        }
    }
}
