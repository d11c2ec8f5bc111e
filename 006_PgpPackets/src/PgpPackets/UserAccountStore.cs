/*
 * Logs on a Windows account with LogonUser and impersonates it on the current thread until Revert
 * undoes the impersonation and closes the token; the finalizer calls Revert as a fallback.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Principal;

using nsoftware.Sys.Internal.Public;

namespace PgpPackets {
	/// <summary>
	/// Logs on as a Windows account and impersonates it.
	/// </summary>
	internal sealed class UserAccountStore {
		private IntPtr token = IntPtr.Zero;
		private WindowsImpersonationContext context;

		[DllImport("kernel32.dll", EntryPoint="CloseHandle", CharSet=CharSet.Auto)]
		internal static extern bool CloseHandle(IntPtr p0);

		[DllImport("advapi32.dll", EntryPoint="LogonUser", SetLastError=true)]
		public static extern bool LogonUser(string p0, string p1, string p2,
			int p3, int p4, out IntPtr p5);

		~UserAccountStore() {
			Revert();
		}

		internal void Impersonate(string user, string passwd) {

			// Closes any earlier token handle before the out parameter below overwrites it.
			Revert();

			//We undo any previous impersonation first

			String domain="";
			// DOMAIN\name splits at the first backslash into domain "DOMAIN" and user "name";
			// without a backslash the domain stays empty.
			int pos=user.IndexOf("\\");
			if (pos>-1){
				domain = user.Substring(0,pos);
				user = user.Substring(pos+1);
			}

			LogonUser(user, domain, passwd,
				3, // LOGON32_LOGON_NETWORK
				0, // LOGON32_PROVIDER_DEFAULT
				out token);

			// Failure is detected by the token staying zero, not by the returned bool.
			if (token == IntPtr.Zero) {
				throw new CSystemException();
			}

			context = System.Security.Principal.WindowsIdentity.Impersonate(token);

		}

		/// <summary>
		/// Both fields are reset, so a second call does nothing.
		/// </summary>
		internal void Revert() {
			if (context!=null) {
				context.Undo();
			}
			context = null;

			if (token != IntPtr.Zero) {
				CloseHandle(token);
			}
			token = IntPtr.Zero;
		}
	}
}
