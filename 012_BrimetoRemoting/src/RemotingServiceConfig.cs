namespace Brimeto.Remoting
{
	/// <summary>
	/// Settings for a remoting core; all flags default to false and Name defaults to null.
	/// </summary>
	public sealed class RemotingServiceConfig
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="RemotingServiceConfig"/> class.
		/// </summary>
		public RemotingServiceConfig()
		{
		}

		/// <summary>
		/// Gets or sets the name.
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether generate unique name.
		/// </summary>
		public bool UseUniqueName { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether disable server.
		/// </summary>
		public bool DisableServer { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether automatic dispose on app exit is disabled.
		/// </summary>
		/// <remarks>
		/// If set to <see langword="false"/> then the <see cref="IRemotingCore"/> will be disposed automatically on app exit. The automatic dispose call can fail in rare cases for unknown reason. Then <see cref="RemotingException"/> with the inner exception <see cref="System.Threading.Tasks.TaskCanceledException"/> is thrown. To bypass the problem set this value to <see langword="true"/> and call <see cref="IRemotingCore.Dispose"/> directly from managed code.
		/// </remarks>
		public bool DisableAutomaticDisposeOnAppExit { get; set; }
	}
}
