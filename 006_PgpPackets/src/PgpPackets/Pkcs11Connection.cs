/*
 * Drives a PKCS#11 token library loaded at run time from a DLL path, turning its C_ exports into
 * delegates and offering slot listing, PIN login, key discovery and slot-event polling. SetDllPath
 * loads and initializes the library, LoadSlots reports slots holding a token, SetSlotId and Login
 * open a session on one slot, and LoadKeyObjects then reads secret and public key objects through
 * the shared session handle. Found items reach an optional listener through the Notify methods,
 * and public keys also become entries in objects, each carrying text built by BuildTokenInfo.
 * ScanTokens runs that sequence over each slot LoadSlots finds, using one PIN.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace PgpPackets
{
	internal sealed class Pkcs11Connection : BaseSocketClient
	{
		/// <summary>
		/// Win32 loader entry points used by LoadFunctions to map the token DLL and look up its C_
		/// exports by name, and by ResetState or a failed load to release it.
		/// </summary>
		[DllImport("kernel32", EntryPoint = "LoadLibrary", SetLastError = true)]
		internal static extern IntPtr LoadLibrary(string path);

		[DllImport("kernel32.dll", EntryPoint = "FreeLibrary", SetLastError = true)]
		internal static extern bool FreeLibrary(IntPtr module);

		[DllImport("kernel32.dll", EntryPoint = "GetProcAddress", SetLastError = true)]
		internal static extern IntPtr GetProcAddress(IntPtr module, string name);

		/// <summary>
		/// Delegates over the library's exports. LoadFunctions assigns every one of them when a
		/// load succeeds, and a single missing export aborts the whole load, so no token call may
		/// run before SetDllPath.
		/// </summary>
		private InitializeFunction cInitialize = null;
		private FinalizeFunction cFinalize = null;
		private GetSlotListFunction cGetSlotList = null;
		private GetSlotInfoFunction cGetSlotInfo = null;
		private OpenSessionFunction cOpenSession = null;
		private CloseSessionFunction cCloseSession = null;
		private LoginFunction cLogin = null;
		private LogoutFunction cLogout = null;
		private FindObjectsInitFunction cFindObjectsInit = null;
		private FindObjectsFunction cFindObjects = null;
		private FindObjectsFinalFunction cFindObjectsFinal = null;
		private GetAttributeValueFunction cGetAttributeValue = null;
		private GetTokenInfoFunction cGetTokenInfo = null;
		private SignInitFunction cSignInit = null;
		private SignFunction cSign = null;
		private VerifyInitFunction cVerifyInit = null;
		private VerifyFunction cVerify = null;
		private EncryptInitFunction cEncryptInit = null;
		private EncryptFunction cEncrypt = null;
		private DecryptInitFunction cDecryptInit = null;
		private DecryptFunction cDecrypt = null;
		private SignEncryptUpdateFunction cSignEncryptUpdate = null;
		private DecryptVerifyUpdateFunction cDecryptVerifyUpdate = null;
		private GenerateKeyFunction cGenerateKey = null;
		private GenerateKeyPairFunction cGenerateKeyPair = null;
		private WrapKeyFunction cWrapKey = null;
		private UnwrapKeyFunction cUnwrapKey = null;
		private DestroyObjectFunction cDestroyObject = null;
		private WaitForSlotEventFunction cWaitForSlotEvent = null;
		/// <summary>
		/// Empty means no library path is set; EnsureDllPath rejects calls in that state, and a
		/// failed LoadFunctions sets it back to empty.
		/// </summary>
		private string dllPath = "";
		/// <summary>
		/// PIN of the current login, kept so BuildTokenInfo and the CsrResult entries can carry it;
		/// ClearSession empties it.
		/// </summary>
		private string pin = "";
		private IntPtr libraryHandle = IntPtr.Zero;
		private bool loggedIn = false;
		/// <summary>
		/// Native session from C_OpenSession, shared by every find and attribute call; IntPtr.Zero
		/// means no open session.
		/// </summary>
		private IntPtr sessionHandle = IntPtr.Zero;
		/// <summary>
		/// Slot chosen by SetSlotId. InvalidSlot blocks Login, and ClearSession, and so Logout,
		/// puts it back.
		/// </summary>
		private IntPtr slotId = InvalidSlot;
		/// <summary>
		/// Login passes this as the user type; 1 is CKU_USER in PKCS#11.
		/// </summary>
		private IntPtr userType = new IntPtr(1);
		private int operationMode = 1;
		/// <summary>
		/// keyId, keyLength and algorithmParameter are read and written by name through
		/// ResolveParameter.
		/// </summary>
		private byte[] keyId = ClientConstants.zh;
		private int keyLength = -1;
		private byte[] algorithmParameter = ClientConstants.zh;
		private byte[] inputData = ClientConstants.zh;
		private byte[] outputData = ClientConstants.zh;
		private int objectIndex = -1;
		/// <summary>
		/// Set while a PollSlotEvents thread is running; IsPolling reports polling as on whenever
		/// this is non-null.
		/// </summary>
		private Thread pollThread = null;
		/// <summary>
		/// Stop request checked by the polling loop before each pass; SetPolling sets it, waits for
		/// the thread, then clears it.
		/// </summary>
		private bool stopPolling = false;
		/// <summary>
		/// Public-key entries from LoadKeyObjects, or after ScanTokens the entries gathered across
		/// slots; ClearSession and ResetState empty it.
		/// </summary>
		private PacketList objects = new PacketList();
		/// <summary>
		/// Ids of the slots reported by the last LoadSlots, walked by ScanTokens.
		/// </summary>
		private PacketList slots = new PacketList();
		/// <summary>
		/// Stays null when the constructor's first argument is not an IPkcs11Listener; then every
		/// Notify method and FireError does nothing.
		/// </summary>
		private IPkcs11Listener listener = null;

		/// <summary>
		/// Sentinel slot id meaning no slot chosen.
		/// </summary>
		private static readonly IntPtr InvalidSlot = new IntPtr(-1);

		/// <summary>
		/// ab goes to the base client; d is kept only when it implements IPkcs11Listener.
		/// </summary>
		public Pkcs11Connection(object d, object ab) : base(ab)
		{
			if (d is IPkcs11Listener)
			{
				listener = (IPkcs11Listener)d;
			}
		}

		/// <summary>
		/// Setting the path reloads at once: LoadFunctions first resets state, so login state,
		/// found objects and any poll thread from before are gone, and an empty path leaves nothing
		/// loaded.
		/// </summary>
		public void SetDllPath(string d)
		{
			dllPath = d;
			LoadFunctions();
		}

		public bool IsLoggedIn()
		{
			return loggedIn;
		}

		/// <summary>
		/// Does nothing when polling is already in the requested state. Starting needs a loaded
		/// library, since the thread calls cWaitForSlotEvent and cGetSlotList; it runs as a
		/// background thread so it does not keep the process alive. Stopping blocks in Join until
		/// the loop sees stopPolling, which can take one 200 ms sleep, then clears the flag so
		/// polling can start again.
		/// </summary>
		public void SetPolling(bool d)
		{
			bool ab = !(d == this.IsPolling());
			if (!ab)
				return;
			ab = !d;
			if (!ab)
			{
				pollThread = new Thread(new ThreadStart(this.PollSlotEvents));
				pollThread.IsBackground = true;
				pollThread.Start();
			}
			else
			{
				stopPolling = true;
				pollThread.Join();
				stopPolling = false;
				pollThread = null;
			}
		}

		public bool IsPolling()
		{
			return !(pollThread == null);
		}

		public PacketList GetObjects()
		{
			return objects;
		}

		/// <summary>
		/// Clears session fields first, then stores the id. Any negative value becomes InvalidSlot,
		/// so SetSlotId(-5) makes the next Login throw 202.
		/// </summary>
		public void SetSlotId(int d)
		{
			ClearSession();
			slotId = ((d < 0) ? InvalidSlot : new IntPtr(d));
		}

		/// <summary>
		/// Polling is stopped first so the poll thread is no longer calling into a library that is
		/// then finalized and freed. FreeLibrary errors are swallowed, and libraryHandle is zeroed
		/// afterwards either way.
		/// </summary>
		public void ResetState()
		{
			SetPolling(false);
			cInitialize = null;
			cGetSlotList = null;
			cGetSlotInfo = null;
			cOpenSession = null;
			cCloseSession = null;
			cLogin = null;
			cLogout = null;
			cFindObjectsInit = null;
			cFindObjects = null;
			cFindObjectsFinal = null;
			cGetAttributeValue = null;
			cGetTokenInfo = null;
			cSignInit = null;
			cSign = null;
			cVerifyInit = null;
			cVerify = null;
			cEncryptInit = null;
			cEncrypt = null;
			cDecryptInit = null;
			cDecrypt = null;
			cSignEncryptUpdate = null;
			cDecryptVerifyUpdate = null;
			cGenerateKeyPair = null;
			cWrapKey = null;
			cUnwrapKey = null;
			cDestroyObject = null;
			loggedIn = false;
			slotId = InvalidSlot;
			userType = new IntPtr(1);
			objects.Clear();
			inputData = ClientConstants.zh;
			outputData = ClientConstants.zh;
			keyId = ClientConstants.zh;
			objectIndex = -1;
			bool ab = !(sessionHandle != IntPtr.Zero) || cCloseSession == null;
			if (!ab)
			{
				cCloseSession(sessionHandle);
			}
			sessionHandle = IntPtr.Zero;
			ab = cFinalize == null;
			if (!ab)
				cFinalize(IntPtr.Zero);
			cFinalize = null;
			ab = !(libraryHandle != IntPtr.Zero);
			if (!ab)
			{
				try
				{
					FreeLibrary(libraryHandle);
				}
				catch (Exception)
				{
				}
			}
			libraryHandle = IntPtr.Zero;
		}

		/// <summary>
		/// Handles three property names here and defers any other to the base. For each, a true
		/// d.G() returns the current value as text (StringUtil.DB for the byte fields, ToString for
		/// keyLength); otherwise the incoming value is stored, through StringUtil.Dc from d.A() or
		/// from d.h(), and an empty string is returned.
		/// </summary>
		protected internal override string ResolveParameter(IPropertyReader d)
		{
			bool ab = !d.e("AlgorithmParameter");
			if (!ab)
			{
				ab = !d.G();
				if (!ab)
					return StringUtil.DB(algorithmParameter);
				algorithmParameter = StringUtil.Dc(d.A());
			}
			else
			{
				ab = !d.e("KeyId");
				if (!ab)
				{
					ab = !d.G();
					if (!ab)
						return StringUtil.DB(keyId);
					keyId = StringUtil.Dc(d.A());
				}
				else
				{
					ab = !d.e("KeyLength");
					if (!ab)
					{
						ab = !d.G();
						if (!ab)
							return keyLength.ToString();
						keyLength = d.h();
					}
					else
						return base.ResolveParameter(d);
				}
			}
			return "";
		}

		/// <summary>
		/// A call while already logged in returns without touching the token. Otherwise a slot must
		/// be set, a session is opened with flags 6 (CKF_RW_SESSION plus CKF_SERIAL_SESSION) and no
		/// notify callback, and the PIN is sent with its character count as length.
		/// </summary>
		public void Login(string d)
		{
			EnsureDllPath();
			int ab;
			bool ac = !loggedIn;
			if (!ac)
				return;
			ac = ((IntPtr)slotId == InvalidSlot);
			if (ac)
				throw new PgpException(202, "Please set the slot id first");
			ab = cOpenSession(slotId, new IntPtr(6), IntPtr.Zero, null, ref sessionHandle);
			CheckResult(ab, "C_OpenSession");
			ab = cLogin(sessionHandle, userType, d, new IntPtr(d.Length));
			// 256 is CKR_USER_ALREADY_LOGGED_IN and counts as success, since PKCS#11 login state
			// is shared by an application's sessions on a token.
			ac = ab == 0 || ab == 256;
			if (!ac)
			{
				// On any other code the new session is closed and cleared before CheckResult
				// throws, so a failed login leaves loggedIn false and sessionHandle zero.
				cCloseSession(sessionHandle);
				sessionHandle = IntPtr.Zero;
				CheckResult(ab, "C_Login");
			}
			loggedIn = true;
			pin = d;
		}

		/// <summary>
		/// Logout and close are each checked, so a failure throws before the later steps. On
		/// success ClearSession also resets the slot, so SetSlotId is needed before the next Login.
		/// </summary>
		public void Logout()
		{
			EnsureDllPath();
			if (!loggedIn)
				throw new PgpException(202, "Please login first");
			int d = cLogout(sessionHandle);
			CheckResult(d, "C_Logout");
			d = cCloseSession(sessionHandle);
			CheckResult(d, "C_CloseSession");
			sessionHandle = IntPtr.Zero;
			ClearSession();
		}

		/// <summary>
		/// Uses a two-call size query: the first C_GetSlotList asks only for a count of all slots,
		/// the array is sized from it, and the second call with tokenPresent true fills in only
		/// slots holding a token and rewrites the count. For example three slots with a token in
		/// one give ad = 3, then ad = 1, so one slot is reported; a count of zero throws 900.
		/// </summary>
		public void LoadSlots()
		{
			EnsureDllPath();
			slots.Clear();
			IntPtr d = IntPtr.Zero;
			uint[] ab = null;
			int ac = cGetSlotList(false, null, ref d);
			CheckResult(ac, "C_GetSlotList");
			int ad = (int)(IntPtr)d;
			ab = new uint[ad];
			ac = cGetSlotList(true, ab, ref d);
			CheckResult(ac, "C_GetSlotList");
			ad = (int)(IntPtr)d;
			bool ae = ad > 0;
			if (!ae)
				throw new PgpException(900, "Cannot connect to token, verify a token is present.");
			for (int aj = 0; aj < ad; aj++)
			{
				IntPtr ak = IntPtr.Zero;
				// Slot info goes through an unmanaged buffer freed in finally. Token info failures
				// are swallowed, leaving a default TokenInfo whose null arrays give empty label,
				// model and serial strings.
				try
				{
					ak = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SlotInfo)));
					ac = cGetSlotInfo(new IntPtr(ab[aj]), ak);
					CheckResult(ac, "C_GetSlotInfo");
					TokenInfo am = new TokenInfo();
					try
					{
						am = GetTokenInfo((int)ab[aj]);
					}
					catch (Exception)
					{
					}
					SlotInfo an = (SlotInfo)Marshal.PtrToStructure(ak, typeof(SlotInfo));
					// PKCS#11 pads these fixed-width fields with blanks; each goes through
					// StringUtil.Dn and then StringUtil.E with a space character.
					string ao = StringUtil.E(StringUtil.Dn(an.description), new char[]
					{
						' '
					});
					string ap = StringUtil.E(StringUtil.Dn(an.manufacturerId), new char[]
					{
						' '
					});
					long aq = an.flags;
					string ar = (am.label != null) ? StringUtil.E(StringUtil.Dn(am.label), new char[]
					{
						' '
					}) : "";
					string at = (am.model != null) ? StringUtil.E(StringUtil.Dn(am.model), new char[]
					{
						' '
					}) : "";
					string au = (am.serialNumber != null) ? StringUtil.E(StringUtil.Dn(am.serialNumber), new char[]
					{
						' '
					}) : "";
					// Slot flag bit 2 is CKF_REMOVABLE_DEVICE; it reaches the listener as the
					// fourth argument.
					bool ay = (aq & 2L) != 0L;
					NotifyKeyFound((int)ab[aj], ao, ap, ay, ar, at, au);
					slots.Add((int)ab[aj]);
				}
				finally
				{
					ae = ak != IntPtr.Zero;
					if (ae)
						Marshal.FreeHGlobal(ak);
				}
			}
		}

		/// <summary>
		/// Needs a logged-in session. Runs two searches, each with a CKA_CLASS plus CKA_TOKEN =
		/// true template: secret keys (class 4), reported to the listener only, then public keys
		/// (class 2), which are also added to objects. Every unmanaged template and attribute
		/// buffer is freed in its own finally.
		/// </summary>
		public void LoadKeyObjects()
		{
			EnsureDllPath();
			bool ab = loggedIn;
			if (!ab)
				throw new PgpException(202, "Please login first.");
			objects.Clear();
			Attribute[] array = null;
			Attribute[] array2;
			try
			{
				// BitConverter gives the class as 4 little-endian bytes, the width of a CK_ULONG
				// on Windows; attribute 1 is CKA_TOKEN with the one-byte value true.
				Attribute d = CreateAttribute(0, BitConverter.GetBytes(4));
				int num = 1;
				byte[] data = new byte[]
				{
					1
				};
				Attribute ac = CreateAttribute(num, data);
				Attribute[] array3 = new Attribute[2];
				array3[0] = d;
				array3[1] = ac;
				array = array3;
				ulong[] ad = this.FindObjects(array);
				// Reads CKA_CLASS, CKA_KEY_TYPE (256), CKA_ID (258) and CKA_LABEL (3). The indexes
				// below depend on this order.
				int[] attribTypes = new int[]
				{
					0,
					256,
					258,
					3
				};
				for (int i = 0; i < ad.Length; i++)
				{
					Attribute[] array4 = null;
					try
					{
						array4 = GetAttributes(ad[i], attribTypes);
						// Index 1 is CKA_KEY_TYPE by the attribTypes order; its buffer was sized
						// by GetAttributes and is read as a 32-bit integer.
						int aq = Marshal.ReadInt32(array4[1].valuePointer);
						byte[] at = new byte[array4[2].valueLength];
						Marshal.Copy(array4[2].valuePointer, at, 0, array4[2].valueLength);
						byte[] au = new byte[array4[3].valueLength];
						Marshal.Copy(array4[3].valuePointer, au, 0, array4[3].valueLength);
						// CKA_VALUE (17) is read on its own; a sensitive value is left empty.
						byte[] ay = new byte[0];
						Attribute[] array7 = null;
						try
						{
							array7 = GetAttributes(ad[i], new int[] { 17 });
							ay = new byte[array7[0].valueLength];
							Marshal.Copy(array7[0].valuePointer, ay, 0, ay.Length);
						}
						catch (PgpException)
						{
						}
						finally
						{
							if (array7 != null)
								FreeAttributes(array7);
						}
						// Secret keys are not added to objects, so -1 goes as the object index.
						NotifyKeyData(at, StringUtil.Dn(au), ay, "SecretKey", aq, -1);
					}
					finally
					{
						bool cm = array4 != null;
						if (cm)
							FreeAttributes(array4);
					}
				}
			}
			finally
			{
				bool ab2 = array != null;
				if (ab2)
					FreeAttributes(array);
			}
			Attribute[] array5 = null;
			try
			{
				// Second pass: public key objects (class 2) on the token.
				Attribute d2 = CreateAttribute(0, BitConverter.GetBytes(2));
				int num2 = 1;
				byte[] data2 = new byte[]
				{
					1
				};
				Attribute ac2 = CreateAttribute(num2, data2);
				array2 = new Attribute[2];
				array2[0] = d2;
				array2[1] = ac2;
				array5 = array2;
				ulong[] cc = this.FindObjects(array5);
				int[] attribTypes2 = new int[]
				{
					0,
					256,
					258,
					3
				};
				for (int j = 0; j < cc.Length; j++)
				{
					Attribute[] array6 = null;
					try
					{
						array6 = GetAttributes(cc[j], attribTypes2);
						// Keys without a CKA_ID are skipped, since the ID is what links a public
						// key to its certificate and private key; continue still runs the finally
						// that frees array6.
						if (array6[2].valueLength <= 0)
							continue;
						int ct = Marshal.ReadInt32(array6[1].valuePointer);
						byte[] cq = new byte[array6[2].valueLength];
						Marshal.Copy(array6[2].valuePointer, cq, 0, array6[2].valueLength);
						byte[] cs = new byte[array6[3].valueLength];
						Marshal.Copy(array6[3].valuePointer, cs, 0, array6[3].valueLength);
						string cv = StringUtil.Dn(cs);
						// GetKeyPem prefers a certificate with the same ID and falls back to the
						// bare public key, returning empty when neither is found.
						string cw = GetKeyPem(cq);
						Hashtable hashtable = new Hashtable();
						HashtableHelper.t(hashtable, "PKCS11_PUBLIC_KEY_PEM", cw);
						HashtableHelper.t(hashtable, "PKCS11_CERT_NAME", cv);
						HashtableHelper.t(hashtable, "PKCS11_KEY_ID", cq);
						// The private key is looked up by the same CKA_ID; 0 is stored when none
						// matches.
						HashtableHelper.t(hashtable, "PKCS11_PRIVATE_KEY_HANDLE", FindKeyHandle(cq, true));
						HashtableHelper.t(hashtable, "PKCS11_PUBLIC_KEY_HANDLE", cc[j]);
						// BuildTokenInfo reads the current slotId and pin, so this has to run
						// before Logout and ClearSession reset them.
						CsrResult aaObj = new CsrResult(20, BuildTokenInfo(hashtable), pin, "*");
						objects.Add(aaObj);
						// The last argument is this entry's position in objects, so the listener
						// can refer back to it.
						NotifyKeyData(cq, cv, StringUtil.DG(cw), "PublicKey", ct, objects.Count - 1);
					}
					finally
					{
						bool cm2 = array6 != null;
						if (cm2)
							FreeAttributes(array6);
					}
				}
			}
			finally
			{
				bool ab3 = array5 != null;
				if (ab3)
					FreeAttributes(array5);
			}
		}

		/// <summary>
		/// d is the library path and ab the PIN tried on every slot. Errors on one slot are caught
		/// into ex and then dropped, so a bad PIN or unreadable key on one slot does not stop the
		/// rest. Whenever a login succeeded, the slot is logged out in finally.
		/// </summary>
		public void ScanTokens(string d, string ab)
		{
			this.ResetState();
			PacketList ac = new PacketList();
			this.SetDllPath(d);
			LoadSlots();
			int i = 0;
			// The bound is read once from slots.r() before the loop.
			int arg_33_0 = slots.r();
			while (i < arg_33_0)
			{
				System.Exception ex = null;
				try
				{
					try
					{
						this.SetSlotId((int)slots.W(i));
						this.Login(ab);
						LoadKeyObjects();
						// Must run before the finally's Logout, because Logout calls ClearSession,
						// which empties objects.
						ac.e(objects);
					}
					catch (System.Exception expr_8E)
					{
						ex = expr_8E;
					}
				}
				finally
				{
					bool ak = this.IsLoggedIn();
					if (ak)
					{
						try
						{
							Logout();
						}
						catch (System.Exception expr_BD)
						{
							ex = expr_BD;
						}
					}
				}
				i++;
			}
			// The list gathered across slots replaces objects, so GetObjects afterwards returns
			// the combined entries.
			objects = ac;
		}

		/// <summary>
		/// Adds library path, slot id, raw slot description and manufacturer bytes, versions and
		/// token fields to d, then returns the text a Pkcs11Store exports from d with the current
		/// pin. Token fields are null when C_GetTokenInfo failed, but the C_GetSlotInfo call is
		/// checked, so an invalid slotId throws 900 before any text is built.
		/// </summary>
		public string BuildTokenInfo(Hashtable d)
		{
			HashtableHelper.t(d, "PKCS11_DLL_PATH", dllPath);
			HashtableHelper.t(d, "PKCS11_SLOT_ID", (int)slotId);
			IntPtr intPtr = IntPtr.Zero;
			string result;
			try
			{
				intPtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SlotInfo)));
				this.CheckResult(cGetSlotInfo(slotId, intPtr), "C_GetSlotInfo");
				SlotInfo tag;
				tag = (SlotInfo)Marshal.PtrToStructure(intPtr, typeof(SlotInfo));
				TokenInfo tag2 = new TokenInfo();
				try
				{
					tag2 = this.GetTokenInfo((int)slotId);
				}
				catch (Exception)
				{
				}
				HashtableHelper.t(d, "PKCS11_SLOT_DESC", tag.description);
				HashtableHelper.t(d, "PKCS11_MANUFACTURER_ID", tag.manufacturerId);
				// Version2 parts are one-byte arrays, so [0] is the whole number; hardware version
				// 2.1 is stored as {2, 1}.
				HashtableHelper.t(d, "PKCS11_HARDWARE_VERSION", new byte[]
				{
					tag.hardwareVersion.major[0],
					tag.hardwareVersion.minor[0]
				});
				HashtableHelper.t(d, "PKCS11_FIRMWARE_VERSION", new byte[]
				{
					tag.firmwareVersion.major[0],
					tag.firmwareVersion.minor[0]
				});
				HashtableHelper.t(d, "PKCS11_TOKEN_LABEL", tag2.label);
				HashtableHelper.t(d, "PKCS11_TOKEN_MANUFACTURER_ID", tag2.manufacturerId);
				HashtableHelper.t(d, "PKCS11_TOKEN_MODEL", tag2.model);
				HashtableHelper.t(d, "PKCS11_SERIAL_NUMBER", tag2.serialNumber);
			}
			finally
			{
				if (intPtr != IntPtr.Zero)
					Marshal.FreeHGlobal(intPtr);
			}
			Pkcs11Store anV;
			anV = new Pkcs11Store();
			anV.StoreAttributes = d;
			result = anV.ExportPkcs11Text(pin);
			return result;
		}

		/// <summary>
		/// Forwards slot id, description, manufacturer, removable flag, label, model and serial to
		/// the listener's G method.
		/// </summary>
		public void NotifyKeyFound(int d, string ab, string ac, bool ad, string aj, string ak, string am)
		{
			if (listener != null)
			{
				listener.G(d, ab, ac, ad, aj, ak, am);
			}
		}

		/// <summary>
		/// d is the slot id; ab is 0 when the slot now holds a token and 1 when it does not, as
		/// PollSlotEvents decides.
		/// </summary>
		public void NotifySlotEvent(int d, int ab)
		{
			if (listener != null)
			{
				listener.e(d, ab);
			}
		}

		public override void FireError(int d, string ab)
		{
			if (listener != null)
			{
				listener.q(d, ab);
			}
		}

		/// <summary>
		/// Forwards key ID, label, key bytes, kind text, key type and object index to listener.M.
		/// </summary>
		public void NotifyKeyData(byte[] d, string ab, byte[] ac, string ad, int aj, int ak)
		{
			if (listener != null)
			{
				listener.M(d, ab, ac, ad, aj, ak);
			}
		}

		/// <summary>
		/// Throws through CheckResult on failure; callers that can do without token data catch this
		/// and keep a default TokenInfo. The buffer is sized by the managed TokenInfo layout and
		/// freed even when the call fails.
		/// </summary>
		private TokenInfo GetTokenInfo(int d)
		{
			TokenInfo ab = new TokenInfo();
			IntPtr ac = IntPtr.Zero;
			try
			{
				ac = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(TokenInfo)));
				int ad = cGetTokenInfo(new IntPtr(d), ac);
				CheckResult(ad, "C_GetTokenInfo");
				ab = (TokenInfo)Marshal.PtrToStructure(ac, typeof(TokenInfo));
			}
			finally
			{
				if (ac != IntPtr.Zero)
					Marshal.FreeHGlobal(ac);
			}
			return ab;
		}

		/// <summary>
		/// Only a true argument resets; false leaves library and session as they are.
		/// </summary>
		public override void OnStateReset(bool d)
		{
			if (d)
			{
				this.ResetState();
			}
		}

		/// <summary>
		/// Polls without blocking: flag 1 is CKF_DONT_BLOCK, and CKR_NO_EVENT (8) makes the loop
		/// sleep 200 ms. On an event the current list of slots holding a token decides the report,
		/// 0 if the event slot is in it and 1 otherwise; an empty list skips the report.
		/// </summary>
		private void PollSlotEvents()
		{
			uint d = 0u;
			while (!stopPolling)
			{
				int ab = cWaitForSlotEvent(new IntPtr(1), ref d, IntPtr.Zero);
				if (ab == 8)
				{
					Thread.Sleep(200);
				}
				else if (ab == 0)
				{
					IntPtr ac = IntPtr.Zero;
					cGetSlotList(false, null, ref ac);
					if (ac == IntPtr.Zero)
						continue;
					uint[] ad = new uint[(int)ac];
					cGetSlotList(true, ad, ref ac);
					bool aj = false;
					for (int ak = 0; ak < (int)ac; ak++)
					{
						if (ad[ak] == d)
						{
							aj = true;
							break;
						}
					}
					NotifySlotEvent((int)d, aj ? 0 : 1);
				}
			}
		}

		/// <summary>
		/// Resolves one export by name; a missing one throws 202 naming it, which LoadFunctions
		/// turns into a failed load.
		/// </summary>
		private Delegate GetFunction(string d, Type ab)
		{
			IntPtr ac = GetProcAddress(libraryHandle, d);
			if (ac == IntPtr.Zero)
				throw new PgpException(202, "Invalid library: Cannot load " + d + " function.");
			return Marshal.GetDelegateForFunctionPointer(ac, ab);
		}

		/// <summary>
		/// Resets first so any previous library is finalized and freed, and returns with nothing
		/// loaded when StringUtil.Dz(dllPath) holds. Any failure, such as an unloadable file, a
		/// missing export or a rejected C_Initialize, empties dllPath, frees the module and
		/// rethrows wrapped in PgpException, so EnsureDllPath then rejects later calls.
		/// </summary>
		private void LoadFunctions()
		{
			this.ResetState();
			bool ad = !StringUtil.Dz(dllPath);
			if (!ad)
				return;
			try
			{
				libraryHandle = LoadLibrary(dllPath);
				if (libraryHandle == IntPtr.Zero)
					throw new PgpException(0, "Failed to load library.");
				cInitialize = (InitializeFunction)GetFunction("C_Initialize", typeof(InitializeFunction));
				cFinalize = (FinalizeFunction)GetFunction("C_Finalize", typeof(FinalizeFunction));
				cGetSlotList = (GetSlotListFunction)GetFunction("C_GetSlotList", typeof(GetSlotListFunction));
				cGetSlotInfo = (GetSlotInfoFunction)GetFunction("C_GetSlotInfo", typeof(GetSlotInfoFunction));
				cOpenSession = (OpenSessionFunction)GetFunction("C_OpenSession", typeof(OpenSessionFunction));
				cCloseSession = (CloseSessionFunction)GetFunction("C_CloseSession", typeof(CloseSessionFunction));
				cLogin = (LoginFunction)GetFunction("C_Login", typeof(LoginFunction));
				cLogout = (LogoutFunction)GetFunction("C_Logout", typeof(LogoutFunction));
				cFindObjectsInit = (FindObjectsInitFunction)GetFunction("C_FindObjectsInit", typeof(FindObjectsInitFunction));
				cFindObjects = (FindObjectsFunction)GetFunction("C_FindObjects", typeof(FindObjectsFunction));
				cFindObjectsFinal = (FindObjectsFinalFunction)GetFunction("C_FindObjectsFinal", typeof(FindObjectsFinalFunction));
				cGetAttributeValue = (GetAttributeValueFunction)GetFunction("C_GetAttributeValue", typeof(GetAttributeValueFunction));
				cGetTokenInfo = (GetTokenInfoFunction)GetFunction("C_GetTokenInfo", typeof(GetTokenInfoFunction));
				cSignInit = (SignInitFunction)GetFunction("C_SignInit", typeof(SignInitFunction));
				cSign = (SignFunction)GetFunction("C_Sign", typeof(SignFunction));
				cVerifyInit = (VerifyInitFunction)GetFunction("C_VerifyInit", typeof(VerifyInitFunction));
				cVerify = (VerifyFunction)GetFunction("C_Verify", typeof(VerifyFunction));
				cEncryptInit = (EncryptInitFunction)GetFunction("C_EncryptInit", typeof(EncryptInitFunction));
				cEncrypt = (EncryptFunction)GetFunction("C_Encrypt", typeof(EncryptFunction));
				cDecryptInit = (DecryptInitFunction)GetFunction("C_DecryptInit", typeof(DecryptInitFunction));
				cDecrypt = (DecryptFunction)GetFunction("C_Decrypt", typeof(DecryptFunction));
				cSignEncryptUpdate = (SignEncryptUpdateFunction)GetFunction("C_SignEncryptUpdate", typeof(SignEncryptUpdateFunction));
				cDecryptVerifyUpdate = (DecryptVerifyUpdateFunction)GetFunction("C_DecryptVerifyUpdate", typeof(DecryptVerifyUpdateFunction));
				cGenerateKey = (GenerateKeyFunction)GetFunction("C_GenerateKey", typeof(GenerateKeyFunction));
				cGenerateKeyPair = (GenerateKeyPairFunction)GetFunction("C_GenerateKeyPair", typeof(GenerateKeyPairFunction));
				cWrapKey = (WrapKeyFunction)GetFunction("C_WrapKey", typeof(WrapKeyFunction));
				cUnwrapKey = (UnwrapKeyFunction)GetFunction("C_UnwrapKey", typeof(UnwrapKeyFunction));
				cDestroyObject = (DestroyObjectFunction)GetFunction("C_DestroyObject", typeof(DestroyObjectFunction));
				cWaitForSlotEvent = (WaitForSlotEventFunction)GetFunction("C_WaitForSlotEvent", typeof(WaitForSlotEventFunction));
				int ab = cInitialize(IntPtr.Zero);
				// 401 is CKR_CRYPTOKI_ALREADY_INITIALIZED, accepted because the library may
				// already be initialized in this process.
				ad = ab == 0 || ab == 401;
				if (!ad)
					throw new PgpException(900, "Failed to initialize the PKCS#11 library, ErrroCode: " + ab);
			}
			catch (Exception ac)
			{
				dllPath = "";
				// Cleared so a later ResetState does not call C_Finalize into a module that is
				// freed just below.
				cFinalize = null;
				if (libraryHandle != IntPtr.Zero)
				{
					FreeLibrary(libraryHandle);
					libraryHandle = IntPtr.Zero;
				}
				throw new PgpException(ac);
			}
		}

		/// <summary>
		/// Guard at the top of the public token methods; it checks only the path, which a failed
		/// load empties.
		/// </summary>
		private void EnsureDllPath()
		{
			if (StringUtil.Dz(dllPath))
				throw new PgpException(202, "Please set DllPath first.");
		}

		/// <summary>
		/// Zero (CKR_OK) returns; any other code throws PgpException 900 naming the function, the
		/// CKR name and the code as eight hex digits. For example 160 from C_Login gives "Failed to
		/// call function C_Login: CKR_PIN_INCORRECT(0x000000A0)". Codes not listed are named
		/// CKR_VENDOR_DEFINED.
		/// </summary>
		private void CheckResult(int d, string ab)
		{
			if (d == 0)
				return;
			string ac = "Failed to call function " + ab + ": ";
			string name;
			switch (d)
			{
				case 1: name = "CKR_CANCEL"; break;
				case 2: name = "CKR_HOST_MEMORY"; break;
				case 3: name = "CKR_SLOT_ID_INVALID"; break;
				case 5: name = "CKR_GENERAL_ERROR"; break;
				case 6: name = "CKR_FUNCTION_FAILED"; break;
				case 7: name = "CKR_ARGUMENTS_BAD"; break;
				case 8: name = "CKR_NO_EVENT"; break;
				case 9: name = "CKR_NEED_TO_CREATE_THREADS"; break;
				case 10: name = "CKR_CANT_LOCK"; break;
				case 16: name = "CKR_ATTRIBUTE_READ_ONLY"; break;
				case 17: name = "CKR_ATTRIBUTE_SENSITIVE"; break;
				case 18: name = "CKR_ATTRIBUTE_TYPE_INVALID"; break;
				case 19: name = "CKR_ATTRIBUTE_VALUE_INVALID"; break;
				case 32: name = "CKR_DATA_INVALID"; break;
				case 33: name = "CKR_DATA_LEN_RANGE"; break;
				case 48: name = "CKR_DEVICE_ERROR"; break;
				case 49: name = "CKR_DEVICE_MEMORY"; break;
				case 50: name = "CKR_DEVICE_REMOVED"; break;
				case 64: name = "CKR_ENCRYPTED_DATA_INVALID"; break;
				case 65: name = "CKR_ENCRYPTED_DATA_LEN_RANGE"; break;
				case 80: name = "CKR_FUNCTION_CANCELED"; break;
				case 81: name = "CKR_FUNCTION_NOT_PARALLEL"; break;
				case 84: name = "CKR_FUNCTION_NOT_SUPPORTED"; break;
				case 96: name = "CKR_KEY_HANDLE_INVALID"; break;
				case 98: name = "CKR_KEY_SIZE_RANGE"; break;
				case 99: name = "CKR_KEY_TYPE_INCONSISTENT"; break;
				case 100: name = "CKR_KEY_NOT_NEEDED"; break;
				case 101: name = "CKR_KEY_CHANGED"; break;
				case 102: name = "CKR_KEY_NEEDED"; break;
				case 103: name = "CKR_KEY_INDIGESTIBLE"; break;
				case 104: name = "CKR_KEY_FUNCTION_NOT_PERMITTED"; break;
				case 105: name = "CKR_KEY_NOT_WRAPPABLE"; break;
				case 106: name = "CKR_KEY_UNEXTRACTABLE"; break;
				case 112: name = "CKR_MECHANISM_INVALID"; break;
				case 113: name = "CKR_MECHANISM_PARAM_INVALID"; break;
				case 130: name = "CKR_OBJECT_HANDLE_INVALID"; break;
				case 144: name = "CKR_OPERATION_ACTIVE"; break;
				case 145: name = "CKR_OPERATION_NOT_INITIALIZED"; break;
				case 160: name = "CKR_PIN_INCORRECT"; break;
				case 161: name = "CKR_PIN_INVALID"; break;
				case 162: name = "CKR_PIN_LEN_RANGE"; break;
				case 163: name = "CKR_PIN_EXPIRED"; break;
				case 164: name = "CKR_PIN_LOCKED"; break;
				case 176: name = "CKR_SESSION_CLOSED"; break;
				case 177: name = "CKR_SESSION_COUNT"; break;
				case 179: name = "CKR_SESSION_HANDLE_INVALID"; break;
				case 180: name = "CKR_SESSION_PARALLEL_NOT_SUPPORTED"; break;
				case 181: name = "CKR_SESSION_READ_ONLY"; break;
				case 182: name = "CKR_SESSION_EXISTS"; break;
				case 183: name = "CKR_SESSION_READ_ONLY_EXISTS"; break;
				case 184: name = "CKR_SESSION_READ_WRITE_SO_EXISTS"; break;
				case 192: name = "CKR_SIGNATURE_INVALID"; break;
				case 193: name = "CKR_SIGNATURE_LEN_RANGE"; break;
				case 208: name = "CKR_TEMPLATE_INCOMPLETE"; break;
				case 209: name = "CKR_TEMPLATE_INCONSISTENT"; break;
				case 224: name = "CKR_TOKEN_NOT_PRESENT"; break;
				case 225: name = "CKR_TOKEN_NOT_RECOGNIZED"; break;
				case 226: name = "CKR_TOKEN_WRITE_PROTECTED"; break;
				case 240: name = "CKR_UNWRAPPING_KEY_HANDLE_INVALID"; break;
				case 241: name = "CKR_UNWRAPPING_KEY_SIZE_RANGE"; break;
				case 242: name = "CKR_UNWRAPPING_KEY_TYPE_INCONSISTENT"; break;
				case 256: name = "CKR_USER_ALREADY_LOGGED_IN"; break;
				case 257: name = "CKR_USER_NOT_LOGGED_IN"; break;
				case 258: name = "CKR_USER_PIN_NOT_INITIALIZED"; break;
				case 259: name = "CKR_USER_TYPE_INVALID"; break;
				case 260: name = "CKR_USER_ANOTHER_ALREADY_LOGGED_IN"; break;
				case 261: name = "CKR_USER_TOO_MANY_TYPES"; break;
				case 272: name = "CKR_WRAPPED_KEY_INVALID"; break;
				case 274: name = "CKR_WRAPPED_KEY_LEN_RANGE"; break;
				case 275: name = "CKR_WRAPPING_KEY_HANDLE_INVALID"; break;
				case 276: name = "CKR_WRAPPING_KEY_SIZE_RANGE"; break;
				case 277: name = "CKR_WRAPPING_KEY_TYPE_INCONSISTENT"; break;
				case 288: name = "CKR_RANDOM_SEED_NOT_SUPPORTED"; break;
				case 289: name = "CKR_RANDOM_NO_RNG"; break;
				case 304: name = "CKR_DOMAIN_PARAMS_INVALID"; break;
				case 336: name = "CKR_BUFFER_TOO_SMALL"; break;
				case 352: name = "CKR_SAVED_STATE_INVALID"; break;
				case 368: name = "CKR_INFORMATION_SENSITIVE"; break;
				case 384: name = "CKR_STATE_UNSAVEABLE"; break;
				case 400: name = "CKR_CRYPTOKI_NOT_INITIALIZED"; break;
				case 401: name = "CKR_CRYPTOKI_ALREADY_INITIALIZED"; break;
				case 416: name = "CKR_MUTEX_BAD"; break;
				case 417: name = "CKR_MUTEX_NOT_LOCKED"; break;
				case 432: name = "CKR_NEW_PIN_MODE"; break;
				case 433: name = "CKR_NEXT_OTP"; break;
				case 512: name = "CKR_FUNCTION_REJECTED"; break;
				default: name = "CKR_VENDOR_DEFINED"; break;
			}
			ac = ac + name + "(0x" + d.ToString("X8") + ")";
			throw new PgpException(900, ac);
		}

		/// <summary>
		/// Resets only managed fields; Logout closes the native session before calling this, and
		/// SetSlotId calls it before storing a new slot.
		/// </summary>
		private void ClearSession()
		{
			pin = "";
			loggedIn = false;
			objectIndex = -1;
			slotId = InvalidSlot;
			operationMode = 1;
			keyId = ClientConstants.zh;
			keyLength = -1;
			algorithmParameter = ClientConstants.zh;
			inputData = ClientConstants.zh;
			outputData = ClientConstants.zh;
			objects.Clear();
		}

		/// <summary>
		/// Copies the value into unmanaged memory owned by the returned attribute, to be released
		/// by FreeAttributes. Null or empty input gives length 0 and a zero pointer, the form
		/// GetAttributes uses to ask the token for sizes.
		/// </summary>
		private Attribute CreateAttribute(int d, byte[] ab)
		{
			Attribute ac = new Attribute();
			ac.type = d;
			if (ab != null && ab.Length > 0)
			{
				ac.valueLength = ab.Length;
				ac.valuePointer = Marshal.AllocHGlobal(ab.Length);
				Marshal.Copy(ab, 0, ac.valuePointer, ab.Length);
			}
			else
			{
				ac.valueLength = 0;
				ac.valuePointer = IntPtr.Zero;
			}
			return ac;
		}

		/// <summary>
		/// Lays the attributes out back to back as a native template. Only the structs are copied,
		/// so value buffers stay shared with d. With Pack = 1 each entry is 4 + pointer + 4 bytes,
		/// 16 in a 64-bit process, so entry 2 starts 32 bytes in. The caller frees the block with
		/// Marshal.FreeHGlobal.
		/// </summary>
		private IntPtr MarshalAttributes(Attribute[] d)
		{
			int size = Marshal.SizeOf(typeof(Attribute));
			IntPtr ab = Marshal.AllocHGlobal(size * d.Length);
			long ac = ab.ToInt64();
			for (int ad = 0; ad < d.Length; ad++)
			{
				Marshal.StructureToPtr(d[ad], new IntPtr(ac + ad * size), false);
			}
			return ab;
		}

		/// <summary>
		/// Frees each value buffer and zeroes its pointer inside the array, so a second call on the
		/// same array frees nothing again.
		/// </summary>
		private void FreeAttributes(Attribute[] d)
		{
			for (int ab = 0; ab < d.Length; ab++)
			{
				if (d[ab].valuePointer != IntPtr.Zero)
					Marshal.FreeHGlobal(d[ab].valuePointer);
				d[ab].valuePointer = IntPtr.Zero;
			}
		}

		/// <summary>
		/// Reads ab structs back from a native template, stepping by the same struct size
		/// MarshalAttributes uses.
		/// </summary>
		private Attribute[] ReadAttributes(IntPtr d, int ab)
		{
			Attribute[] ac = new Attribute[ab];
			long ad = d.ToInt64();
			int size = Marshal.SizeOf(typeof(Attribute));
			for (int aj = 0; aj < ab; aj++)
			{
				ac[aj] = (Attribute)Marshal.PtrToStructure(new IntPtr(ad + aj * size), typeof(Attribute));
			}
			return ac;
		}

		/// <summary>
		/// Two passes of C_GetAttributeValue on object d: the first with null buffers so the token
		/// reports each length, the second with buffers of those sizes so it fills in the values.
		/// The returned structs point at those buffers, which the caller frees with FreeAttributes.
		/// An attribute the token will not reveal makes a call fail and CheckResult throw.
		/// </summary>
		private Attribute[] GetAttributes(ulong d, int[] ab)
		{
			IntPtr ac = IntPtr.Zero;
			try
			{
				Attribute[] ad = new Attribute[ab.Length];
				for (int aj = 0; aj < ad.Length; aj++)
				{
					ad[aj] = CreateAttribute(ab[aj], null);
				}
				IntPtr ak = new IntPtr((long)d);
				IntPtr am = new IntPtr(ad.Length);
				ac = MarshalAttributes(ad);
				int aq = cGetAttributeValue(sessionHandle, ak, ac, am);
				CheckResult(aq, "C_GetAttributeValue");
				Attribute[] at = ReadAttributes(ac, ad.Length);
				for (int au = 0; au < ad.Length; au++)
				{
					ad[au].valueLength = at[au].valueLength;
					ad[au].valuePointer = Marshal.AllocHGlobal(ad[au].valueLength);
				}
				// The first template block is freed and rebuilt because its structs still hold
				// null pointers; the rebuilt one carries the new buffers.
				Marshal.FreeHGlobal(ac);
				ac = IntPtr.Zero;
				ac = MarshalAttributes(ad);
				aq = cGetAttributeValue(sessionHandle, ak, ac, am);
				CheckResult(aq, "C_GetAttributeValue");
				return ReadAttributes(ac, ad.Length);
			}
			finally
			{
				if (ac != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(ac);
					ac = IntPtr.Zero;
				}
			}
		}

		/// <summary>
		/// Runs one search with template d, freeing the template block as soon as C_FindObjectsInit
		/// returns. Handles are then fetched one per call until a non-zero return or a call that
		/// yields no object, so a fetch error just ends the list. C_FindObjectsFinal closes the
		/// search and is checked.
		/// </summary>
		private ulong[] FindObjects(Attribute[] d)
		{
			List<ulong> ab = new List<ulong>();
			int ac = 0;
			IntPtr ad = IntPtr.Zero;
			try
			{
				ad = MarshalAttributes(d);
				ac = cFindObjectsInit(sessionHandle, ad, new IntPtr(d.Length));
				CheckResult(ac, "C_FindObjectsInit");
			}
			finally
			{
				if (ad != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(ad);
					ad = IntPtr.Zero;
				}
			}
			IntPtr[] aj = new IntPtr[] { IntPtr.Zero };
			IntPtr ak = IntPtr.Zero;
			IntPtr am = new IntPtr(1);
			while (true)
			{
				ac = cFindObjects(sessionHandle, aj, am, ref ak);
				if (ac != 0 || ak.ToInt64() != 1L)
					break;
				ab.Add((ulong)aj[0].ToInt64());
			}
			ac = cFindObjectsFinal(sessionHandle);
			CheckResult(ac, "C_FindObjectsFinal");
			return ab.ToArray();
		}

		/// <summary>
		/// Looks for a token certificate object (class 1) with CKA_ID d and returns the first
		/// match's CKA_VALUE run through StringUtil.d with "CERTIFICATE" and then StringUtil.Dn;
		/// returns empty when none matches.
		/// </summary>
		private string FindCertificatePem(byte[] d)
		{
			string ab = "";
			Attribute[] ac = null;
			try
			{
				Attribute ad = CreateAttribute(0, BitConverter.GetBytes(1));
				Attribute aj = CreateAttribute(1, new byte[] { 1 });
				Attribute ak = CreateAttribute(258, d);
				ac = new Attribute[] { ad, aj, ak };
				ulong[] am = this.FindObjects(ac);
				if (am.Length > 0)
				{
					Attribute[] at = null;
					try
					{
						at = GetAttributes(am[0], new int[] { 17 });
						byte[] au = new byte[at[0].valueLength];
						Marshal.Copy(at[0].valuePointer, au, 0, au.Length);
						return StringUtil.Dn(StringUtil.d(au, "CERTIFICATE"));
					}
					finally
					{
						if (at != null)
							FreeAttributes(at);
					}
				}
			}
			finally
			{
				if (ac != null)
					FreeAttributes(ac);
			}
			return ab;
		}

		/// <summary>
		/// Finds the public key object with ID d and exports it, passing -1 so ExportPublicKey
		/// reads the key type itself; 0 from FindKeyHandle means no such object.
		/// </summary>
		private string GetPublicKeyPem(byte[] d)
		{
			ulong ab = FindKeyHandle(d, false);
			if (ab == 0ul)
				return "";
			return ExportPublicKey(ab, -1);
		}

		/// <summary>
		/// ab picks the class: true searches private keys (3), false public keys (2). The first
		/// match is returned, or 0 when none match, a value PKCS#11 never uses as a valid handle.
		/// </summary>
		private ulong FindKeyHandle(byte[] d, bool ab)
		{
			Attribute[] ac = null;
			try
			{
				Attribute ad = CreateAttribute(0, BitConverter.GetBytes(ab ? 3 : 2));
				Attribute aj = CreateAttribute(1, new byte[] { 1 });
				Attribute ak = CreateAttribute(258, d);
				ac = new Attribute[] { ad, aj, ak };
				ulong[] am = this.FindObjects(ac);
				return am.Length > 0 ? am[0] : 0ul;
			}
			finally
			{
				if (ac != null)
					FreeAttributes(ac);
			}
		}

		/// <summary>
		/// A negative ab makes it read CKA_KEY_TYPE first. Key type 0 (CKK_RSA) uses CKA_MODULUS
		/// (288) and CKA_PUBLIC_EXPONENT (290); type 3 (CKK_EC) uses CKA_EC_PARAMS (384) and
		/// CKA_EC_POINT (385). Any other type gives an empty string.
		/// </summary>
		private string ExportPublicKey(ulong d, int ab)
		{
			if (ab < 0)
			{
				Attribute[] ad = null;
				try
				{
					ad = GetAttributes(d, new int[] { 256 });
					ab = Marshal.ReadInt32(ad[0].valuePointer);
				}
				finally
				{
					if (ad != null)
						FreeAttributes(ad);
				}
			}
			if (ab == 0)
			{
				Attribute[] aj = null;
				try
				{
					aj = GetAttributes(d, new int[] { 288, 290 });
					RSAParameters ak = new RSAParameters();
					ak.Modulus = new byte[aj[0].valueLength];
					Marshal.Copy(aj[0].valuePointer, ak.Modulus, 0, ak.Modulus.Length);
					ak.Exponent = new byte[aj[1].valueLength];
					Marshal.Copy(aj[1].valuePointer, ak.Exponent, 0, ak.Exponent.Length);
					CryptoHelper.j(ref ak);
					return CertificateFactory.vy(ak);
				}
				finally
				{
					if (aj != null)
						FreeAttributes(aj);
				}
			}
			if (ab == 3)
			{
				Attribute[] am = null;
				CurveKeyPair aq = new CurveKeyPair();
				try
				{
					am = GetAttributes(d, new int[] { 384, 385 });
					byte[] at = new byte[am[0].valueLength];
					Marshal.Copy(am[0].valuePointer, at, 0, at.Length);
					Asn1Builder au = new Asn1Builder(at);
					au.ew();
					// 48 is the DER SEQUENCE tag: such parameters are parsed as an explicit
					// structure and mapped to a curve index, anything else is read as a curve
					// identifier.
					if (au.G() == 48)
					{
						KeyParameters ay = CertificateFactory.ParseEcKeyInfo(au.eY());
						aq.AlgorithmId = EcKeyData.GetCurveIndex(ay);
					}
					else
					{
						aq.SetCurveByOid(au.eG());
					}
					// The point value is DER-wrapped as well, so it is parsed again and the inner
					// content passed to SplitSignature.
					at = new byte[am[1].valueLength];
					Marshal.Copy(am[1].valuePointer, at, 0, at.Length);
					au = new Asn1Builder(at);
					au.ew();
					aq.SplitSignature(au.eY());
					return CertificateFactory.EcKeyToPem(aq, true);
				}
				finally
				{
					if (am != null)
						FreeAttributes(am);
				}
			}
			return "";
		}

		/// <summary>
		/// An empty ID returns "" at once; otherwise a matching certificate wins and the bare
		/// public key is the fallback.
		/// </summary>
		private string GetKeyPem(byte[] d)
		{
			if (d == null || d.Length == 0)
				return "";
			string ab = this.FindCertificatePem(d);
			if (!StringUtil.Dz(ab))
				return ab;
			return this.GetPublicKeyPem(d);
		}

		/// <summary>
		/// Every export is called with the Cdecl convention, with handles and counts carried as
		/// IntPtr.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int FindObjectsInitFunction(IntPtr session, IntPtr template, IntPtr count);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int LogoutFunction(IntPtr session);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GetSlotInfoFunction(IntPtr slot, IntPtr info);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int FinalizeFunction(IntPtr reserved);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int CloseSessionFunction(IntPtr session);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int OpenSessionFunction(IntPtr slot, IntPtr flags, IntPtr application, NotifyCallback notify, ref IntPtr session);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int SignInitFunction(IntPtr session, IntPtr mechanism, IntPtr key);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int InitializeFunction(IntPtr args);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GetAttributeValueFunction(IntPtr session, IntPtr obj, IntPtr template, IntPtr count);

		/// <summary>
		/// Login passes the PIN's character count as pinLength.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int LoginFunction(IntPtr session, IntPtr userType, string pin, IntPtr pinLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int NotifyCallback(uint session, uint notification, IntPtr application);

		/// <summary>
		/// slotList may be null to ask only for the count, as LoadSlots and PollSlotEvents do on
		/// their first call.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GetSlotListFunction(bool tokenPresent, uint[] slotList, ref IntPtr count);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int FindObjectsFinalFunction(IntPtr session);

		/// <summary>
		/// FindObjects passes a one-element array and maxCount 1, so count comes back 0 or 1.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int FindObjectsFunction(IntPtr session, IntPtr[] objects, IntPtr maxCount, ref IntPtr count);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GetTokenInfoFunction(IntPtr slot, IntPtr info);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int SignFunction(IntPtr session, byte[] data, IntPtr dataLength, IntPtr signature, ref IntPtr signatureLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int SignEncryptUpdateFunction(IntPtr session, byte[] part, IntPtr partLength, IntPtr encryptedPart, ref IntPtr encryptedPartLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int VerifyFunction(IntPtr session, byte[] data, IntPtr dataLength, byte[] signature, IntPtr signatureLength);

		/// <summary>
		/// One template entry: attribute type, value buffer and its byte length. Pack = 1 keeps the
		/// fields adjacent, which fixes the stride MarshalAttributes and ReadAttributes step by.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct Attribute
		{
			public int type;
			public IntPtr valuePointer;
			public int valueLength;
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int DestroyObjectFunction(IntPtr session, IntPtr obj);

		/// <summary>
		/// Filled from the buffer C_GetSlotInfo writes; the byte arrays are fixed-width text, and
		/// LoadSlots tests bit 2 of flags.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct SlotInfo
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
			public byte[] description;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[] manufacturerId;
			public int flags;
			public Version2 hardwareVersion;
			public Version2 firmwareVersion;
		}

		/// <summary>
		/// Each part is a one-byte array, so BuildTokenInfo reads element 0.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct Version2
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
			public byte[] major;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
			public byte[] minor;
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int VerifyInitFunction(IntPtr session, IntPtr mechanism, IntPtr key);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int UnwrapKeyFunction(IntPtr session, IntPtr mechanism, IntPtr unwrappingKey, IntPtr wrappedKey, IntPtr wrappedKeyLength, IntPtr template, IntPtr attributeCount, ref IntPtr key);

		/// <summary>
		/// Target of C_GetTokenInfo in GetTokenInfo, whose buffer size comes from this layout;
		/// LoadSlots and BuildTokenInfo read its text fields.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		internal struct TokenInfo
		{
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[] label;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[] manufacturerId;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] model;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] serialNumber;
			public IntPtr flags;
			public IntPtr maxSessionCount;
			public IntPtr sessionCount;
			public IntPtr maxRwSessionCount;
			public IntPtr rwSessionCount;
			public IntPtr maxPinLen;
			public IntPtr minPinLen;
			public IntPtr totalPublicMemory;
			public IntPtr freePublicMemory;
			public IntPtr totalPrivateMemory;
			public IntPtr freePrivateMemory;
			public Version2 hardwareVersion;
			public Version2 firmwareVersion;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
			public byte[] utcTime;
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int EncryptFunction(IntPtr session, byte[] data, IntPtr dataLength, IntPtr encryptedData, ref IntPtr encryptedDataLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int WrapKeyFunction(IntPtr session, IntPtr mechanism, IntPtr wrappingKey, IntPtr key, IntPtr wrappedKey, ref IntPtr wrappedKeyLength);

		/// <summary>
		/// PollSlotEvents passes flags 1 and reads the slot that raised the event from slot.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int WaitForSlotEventFunction(IntPtr flags, ref uint slot, IntPtr reserved);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int DecryptVerifyUpdateFunction(IntPtr session, byte[] encryptedPart, IntPtr encryptedPartLength, IntPtr part, ref IntPtr partLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GenerateKeyPairFunction(IntPtr session, IntPtr mechanism, IntPtr publicKeyTemplate, IntPtr publicKeyAttributeCount, IntPtr privateKeyTemplate, IntPtr privateKeyAttributeCount, ref IntPtr publicKey, ref IntPtr privateKey);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int GenerateKeyFunction(IntPtr session, IntPtr mechanism, IntPtr template, IntPtr count, ref IntPtr key);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int DecryptFunction(IntPtr session, byte[] encryptedData, IntPtr encryptedDataLength, IntPtr data, ref IntPtr dataLength);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int DecryptInitFunction(IntPtr session, IntPtr mechanism, IntPtr key);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		private delegate int EncryptInitFunction(IntPtr session, IntPtr mechanism, IntPtr key);
	}
}
