/*
 * Wraps a credentials SecHandle so it is released at most once, by Dispose or by the finalizer,
 * and records the settings it was built with. Configure stores those settings, and MatchesSettings
 * returns true only when every given value equals the stored one. Equals compares two wrappers by
 * the dwLower and dwUpper of their handles.
 */
using nsoftware.Sys.Internal.Public;
using System;

namespace PgpPackets {

	internal sealed class CredentialHandle : IDisposable
	{
		int protocols;
		bool firstFlag;
		bool secondFlag;
		bool thirdFlag;
		int options;
		string firstName;
		string secondName;
		IntPtr context;
		/// <summary>
		/// Set to null once released, so GetCredentials returns null and Equals returns false after
		/// disposal.
		/// </summary>
		SecHandle handle = null;
		bool disposed = false;

		public CredentialHandle(SecHandle credentials)
		{
			handle = credentials;
		}

		~CredentialHandle()
		{
			Dispose(false);
		}

		public SecHandle GetCredentials()
		{
			return handle;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private void Dispose(bool disposing)
		{
			// The flag and null check keep the release from running twice, for example when
			// Dispose is called twice.
			if (!disposed && handle != null)
			{
				try
				{
					SecurityBase.FreeCredentialsHandle(handle);
				}
				catch 
				{
				}
				finally
				{
					// Runs even if the release call throws.
					handle = null;
				}
			}
			disposed = true;
		}

		public override bool Equals(object obj)
		{
			if (obj == null || !(obj is CredentialHandle))
				return false;
			CredentialHandle other = obj as CredentialHandle;
			// A wrapper whose handle is null never equals anything, itself included.
			if (handle == null || other.GetCredentials() == null)
				return false;
			else
				return (handle.dwLower == other.GetCredentials().dwLower && handle.dwUpper == other.GetCredentials().dwUpper);
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public void Configure(int protocols, bool firstFlag, bool secondFlag, bool thirdFlag, int options, string firstName, string secondName, IntPtr context)
		{			
			this.protocols = protocols;
			this.firstFlag = firstFlag;
			this.secondFlag = secondFlag;
			this.thirdFlag = thirdFlag;
			this.options = options;
			this.firstName = firstName;
			this.secondName = secondName;
			this.context = context;
		}

		public bool MatchesSettings(int protocols, bool firstFlag, bool secondFlag, bool thirdFlag, int options, string firstName, string secondName, IntPtr context)
		{
			// Names match when both are null or equal by string.Equals; context is compared as a
			// pointer value.
			return (this.protocols == protocols && this.firstFlag == firstFlag && this.secondFlag == secondFlag && this.thirdFlag == thirdFlag && this.options == options && (this.firstName == null && firstName == null || this.firstName != null && this.firstName.Equals(firstName)) && (this.secondName == null && secondName == null || this.secondName != null && this.secondName.Equals(secondName)) && this.context == context);
		}
	}
}
