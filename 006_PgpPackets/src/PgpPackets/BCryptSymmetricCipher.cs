/*
 * Drives an AES provider, through calls on BCryptNative, to encrypt and decrypt byte arrays in
 * CBC, ECB, CFB, a counter mode and an XTS mode. Initialize, or ImportKey for XTS, must run first:
 * it records the mode and padding, opens the provider and imports the key into handles that
 * EncryptBlocks and DecryptBlocks then use. Counter mode is built in ProcessCTR from independent
 * encryptions of a running counter kept in mIV. XTS runs either natively or, when the static probe
 * fails, through TransformSector's fallback, which uses hKey for data and hKey2 for tweaks.
 * Dispose or the finalizer frees the key handles, their unmanaged buffers and the provider handle.
 */
using PgpPackets;
using System; 
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;

namespace PgpPackets
{
    internal sealed class BCryptSymmetricCipher
    {
        /// <summary>
        /// These casts give values past the members CipherMode defines, so CTR and XTS can travel
        /// in the same CipherMode field and parameter as the built-in modes.
        /// </summary>
        private const CipherMode CipherModeCTR = (CipherMode)6;
        private const CipherMode CipherModeXTS = (CipherMode)7;
        /// <summary>
        /// Initialize compares the CFB feedback-size status against this value; a match is fatal
        /// only when the requested size is 16 bytes, and any other nonzero status throws.
        /// </summary>
        private const int StatusNotSupported = unchecked((int)0xC00000BB);

        /// <summary>
        /// Initializes a new instance of the BCryptSymmetricCipher class
        /// </summary>
        public BCryptSymmetricCipher()
        {
        }

        /// <summary>
        /// Releases the handles when the object is finalized.
        /// </summary>
        ~BCryptSymmetricCipher()
        {
            // Dispose(false) does not branch on its argument, so the finalizer frees the same key
            // handles, unmanaged key buffers and provider handle as an explicit Dispose.
            Dispose(false);
        }

        /// <summary>
        /// Runs once per process: it tries to open an XTS-AES provider and keeps only whether the
        /// status was 0. That flag decides, in ImportKey and TransformSector, between the native
        /// XTS path and the two-key fallback.
        /// </summary>
        static BCryptSymmetricCipher()
        {
            xtsSupported = false;

            IntPtr hAesProv = IntPtr.Zero;

            int stat = BCryptNative.q(out hAesProv, "XTS-AES", null, 0);
            xtsSupported = (stat == 0);

            // The probe handle is closed at once; each instance opens its own provider later.
            if (hAesProv != IntPtr.Zero)
            {
                BCryptNative.o(hAesProv, 0);
                hAesProv = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Opens the AES provider for the given cipher mode and imports the key. XTS mode is set up by ImportKey.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="nonce"></param>
        /// <param name="encrypt"></param>
        public void Initialize(byte[] key, byte[] nonce, bool encrypt, CipherMode cipherMode, PaddingMode paddingMode, int feedBackSize)
        {
            int status = 0;
            this.mPaddingMode = paddingMode;
            mCipherMode = cipherMode;

            // For XTS the nonce and feedback size are ignored; ImportKey opens the provider and
            // sets 512-byte data units, and the data unit number later comes from mOffset instead
            // of an IV.
            if (mCipherMode == CipherModeXTS)
            {
                ImportKey(key, 512);
                return;
            }

            // Every mode except ECB gets a 16-byte IV buffer; in counter mode this same buffer is
            // the running counter that ProcessCTR advances.
            if (cipherMode != CipherMode.ECB)
            {
                mIV = new byte[16];
                mIVLength = 16;

                // A shorter nonce leaves the remaining IV bytes zero, e.g. a 12-byte nonce gives
                // 12 nonce bytes then four zeros; a nonce longer than 16 bytes or a null nonce
                // makes Array.Copy throw.
                Array.Copy(nonce, 0, mIV, 0, nonce.Length);
            }
            else
            {
                mIV = null;
                mIVLength = 0;
            }

            status = BCryptNative.q(out hAesProv, "AES", null, 0);
            if (status != 0)
                throw new PgpException(1003, "Cannot open AES algorithm provider.");

            // Picks the mode string passed to the provider. Counter mode uses the same string as
            // ECB because ProcessCTR encrypts counter blocks independently and does the XOR
            // itself; OFB, CTS and any other value are rejected with error 1001.
            byte[] iv;
            if (cipherMode == CipherMode.CBC)
                iv = Encoding.Unicode.GetBytes(BCryptNative.O);
            else if (cipherMode == CipherMode.ECB)
                iv = Encoding.Unicode.GetBytes(BCryptNative.N);
            else if (cipherMode == CipherMode.CFB)
                iv = Encoding.Unicode.GetBytes(BCryptNative.V);
            else if (cipherMode == CipherModeCTR)
                iv = Encoding.Unicode.GetBytes(BCryptNative.N);
            else
                throw new PgpException(1001, "Invalid cipher mode.");
            BCryptNative.S(hAesProv, BCryptNative.E, iv);

            // CFB works in segments of feedBackSize bits, e.g. 8 gives 1-byte segments and 128
            // gives 16; the byte count goes to the provider call below and becomes the block size
            // that EncryptBlocks and DecryptBlocks check lengths against.
            if (cipherMode == CipherMode.CFB)
            {
                m_iInputBlockSize = feedBackSize / 8;
                byte[] ibs = System.BitConverter.GetBytes(m_iInputBlockSize);

                status = BCryptNative.u(hAesProv, BCryptNative.k, ibs, 0);
                if (status == StatusNotSupported)
                {
                    // A not-supported status is tolerated for other sizes, leaving
                    // m_iInputBlockSize at the requested value; only a 16-byte request throws
                    // here.
                    if (m_iInputBlockSize == 16)
                        throw new PgpException(1001, "CFB 128 cipher mode is not supported.");
                }
                else if (status != 0)
                {
                    throw new PgpException(1001, "Failed to set cipher mode. Error code: " + status);
                }
            }
            else
            {
                m_iInputBlockSize = 16;
            }

            // Frees any key left from an earlier Initialize or ImportKey, so its handle and buffer
            // are not lost when hKey and pbKeyObject are overwritten.
            Dispose_Key();

            // The first four returned bytes are read as the key object length, which sizes the
            // unmanaged buffer handed to the import call; that buffer stays allocated until
            // Dispose_Key.
            byte[] objLenB = BCryptNative.B(hAesProv, BCryptNative.xi);
            int objLen = BitConverter.ToInt32(objLenB, 0);
            pbKeyObject = Marshal.AllocHGlobal(objLen);

            // Blob layout: BCryptNative.xj, a 4-byte field, a 4-byte key length, then the key; a
            // 32-byte key gives xj.Length + 40 bytes.
            byte[] plain = new byte[BCryptNative.xj.Length + 4 + 4 + key.Length];
            int pos = 0;

            Array.Copy(BCryptNative.xj, 0, plain, pos, BCryptNative.xj.Length);
            pos += BCryptNative.xj.Length;

            // Only the first byte of the 4-byte field is set to 1; the other three stay zero from
            // array creation, and pos skips all four.
            plain[pos] = 0x01;
            pos += 4;

            // The length is written in BitConverter's machine byte order.
            byte[] len = System.BitConverter.GetBytes(key.Length);

            Array.Copy(len, 0, plain, pos, 4);
            pos += 4;

            Array.Copy(key, 0, plain, pos, key.Length);

            // hKey and pbKeyObject now belong to this instance and are released by Dispose_Key.
            status = (int)BCryptNative.r(hAesProv, IntPtr.Zero, BCryptNative.p, out hKey, pbKeyObject, objLen, plain, plain.Length, 0);
            if (status != 0)
            {
                throw new PgpException(1004, "Cannot import key. Error code: " + status);
            }
        }

        /// <summary>
        /// Sets up XTS-AES with the given data unit size, natively or with two AES keys
        /// </summary>
        /// <param name="key"></param>
        /// <param name="blockSize"></param>
        public void ImportKey(byte[] key, int blockSize)
        {
            // Any earlier key is released first; mCipherMode is forced to XTS so EncryptBlocks and
            // DecryptBlocks route to TransformSector, and blockSize becomes the data unit size
            // that mOffset counts in.
            Dispose_Key();
            mCipherMode = CipherModeXTS;
            size = blockSize;

            int status;
            // Native path: one key handle is built from the whole key and given the data unit
            // length; hKey2 stays zero.
            if (xtsSupported)
            {
                //
                // Open Algorithm Provider
                //
                status = BCryptNative.q(out hAesProv, "XTS-AES", null, 0);
                if (status != 0)
                    throw new PgpException(1003, "Cannot open XTS-AES algorithm provider.");

                //
                // Generate symmetric key
                //
                status = BCryptNative.s(hAesProv, out hKey, null, 0, key, key.Length, 0);
                if (status != 0)
                    throw new PgpException(1004, "Failed to generate symmetric key.");

                //
                // set message block length
                //
                byte[] bBlockLength = System.BitConverter.GetBytes(blockSize);

                status = BCryptNative.L(hKey, BCryptNative.k, bBlockLength, bBlockLength.Length, 0);
                if (status != 0)
                    throw new PgpException(1005, "Failed to set MessageBlockLength property.");
            }
            else 
            {
                // The fallback splits the key in halves, e.g. 64 bytes into two 32-byte keys: key1
                // becomes hKey, which transforms the data, and key2 becomes hKey2, which
                // TransformSector uses only to encrypt tweaks.
                byte[] key1 = new byte[key.Length/2];
                byte[] key2 = new byte[key.Length/2];

                Array.Copy(key, 0, key1, 0, key1.Length);
                Array.Copy(key, key.Length/2, key2, 0, key2.Length);

                status = BCryptNative.q(out hAesProv, "AES", null, 0);
                if (status != 0)
                    throw new PgpException(1003, "Cannot open AES algorithm provider.");

                // The provider gets the ECB mode string, so blocks passed together in one call are
                // handled independently, as TransformSector's batched XOR-encrypt-XOR steps need.
                BCryptNative.S(hAesProv, BCryptNative.E, Encoding.Unicode.GetBytes(BCryptNative.N));

                byte[] objLenB = BCryptNative.B(hAesProv, BCryptNative.xi);
                int objLen = BitConverter.ToInt32(objLenB, 0);
                pbKeyObject = Marshal.AllocHGlobal(objLen);

                // plain1 is given the same parts, in the same order, as the blob built in
                // Initialize, with key1 as the key.
                ByteBuffer plain1 = new ByteBuffer();
                plain1.o(BCryptNative.xj);
                plain1.o( new byte[] {1, 0, 0, 0} );
                plain1.B(System.BitConverter.GetBytes(key1.Length), 0, 4);
                plain1.B(key1, 0, key1.Length);

                status = (int) BCryptNative.r(hAesProv, IntPtr.Zero, BCryptNative.p, out hKey, pbKeyObject, objLen, plain1.t(), plain1.D(), 0);
                if (status != 0)
                {
                    throw new PgpException(1004, "Cannot import key. Error code: " + status);
                }

                // Both keys share one provider and one key object length, but each gets its own
                // unmanaged buffer, freed separately by Dispose_Key.
                pbKeyObject2 = Marshal.AllocHGlobal(objLen);

                ByteBuffer plain2 = new ByteBuffer();
                plain2.o(BCryptNative.xj);
                plain2.o(new byte[] { 1, 0, 0, 0 });
                plain2.B(System.BitConverter.GetBytes(key2.Length), 0, 4);
                plain2.B(key2, 0, key2.Length);

                status = (int)BCryptNative.r(hAesProv, IntPtr.Zero, BCryptNative.p, out hKey2, pbKeyObject2, objLen, plain2.t(), plain2.D(), 0);
                if (status != 0)
                {
                    throw new PgpException(1004, "Cannot import key. Error code: " + status);
                }
            }
        }

        /// <summary>
        /// Cipher Mode. 
        /// </summary>
        public CipherMode GetCipherMode() { return mCipherMode; }

        /// <summary>
        /// Padding Mode. 
        /// </summary>
        public PaddingMode GetPaddingMode() { return this.mPaddingMode; }

        /// <summary>
        /// Input Block Size. For CFB it is the feedback size in bytes, otherwise 16 bytes.
        /// </summary>
        public int GetBlockLength()
        {
            return this.m_iInputBlockSize;
        }
        /// <summary>
        /// Encrypts count bytes from inArray at offset into outArray at outOffset and returns the
        /// bytes written. Non-final calls must pass whole 16-byte blocks; the final call may end in
        /// a partial block, which is padded to a full block unless padding is None. XTS goes to
        /// TransformSector with the current data unit number.
        /// </summary>
        public int EncryptBlocks(byte[] inArray, int offset, int count, byte[] outArray, int outOffset, bool final)
        {
            int status = 0;
            bool bIsCTR = (mCipherMode == CipherModeCTR);
            int outWritten = 0;
            int totalWritten = 0;
            int rem;

            if (mCipherMode == CipherModeXTS)
            {
                return TransformSector(inArray, offset, count, outArray, outOffset, mOffset, true, final);
            }

            // With no padding and a 1-byte block size (8-bit CFB) any length is whole, so rem
            // stays 0; otherwise rem is the byte count past the last full 16-byte block, e.g. 40
            // bytes give rem 8.
            if (this.mPaddingMode == PaddingMode.None && m_iInputBlockSize == 1)
            {
                rem = 0;
            }
            else
            {
                rem = count % 16;
            }

            if (final)
            {
                // With padding, the output must hold count rounded up to the next block, plus a
                // whole block when already aligned: 40 bytes with rem 8 need 48, and 32 bytes with
                // rem 0 also need 48.
                if (rem > 0 && this.mPaddingMode == PaddingMode.None)
                    throw new PgpException(1002, "Length is not a multiple of InputBlockSize and Padding is set to None.");

                //
                // if padding is not None then we need at least count - remainder + InputBlockSize bytes in outArray.
                //
                if (this.mPaddingMode != PaddingMode.None && (outArray.Length-outOffset) < ((count+ m_iInputBlockSize - rem)))
                    throw new PgpException(1005, "The output buffer is too small.");
            }
            else if (rem > 0)
            {
                // No bytes are carried between calls, so a non-final call with a partial block is
                // rejected.
                throw new PgpException(1005, "Length must be a multiple of InputBlockSize.");
            }

            //
            // Encrypt Loop
            //
            int len = count - rem;


            // t and o start as the caller's arrays; the native call takes whole arrays with no
            // offset, so temporary copies are made only when offset or outOffset is nonzero.
            byte[] t = inArray;
            byte[] o = outArray;

            for (totalWritten = 0; totalWritten < len; totalWritten += outWritten)
            {
                len = count - rem - totalWritten;

                if (bIsCTR)
                {
                    // Counter mode is handled in managed code by ProcessCTR, which writes straight
                    // into outArray at outOffset.
                    outWritten = ProcessCTR(inArray, offset, len, outArray, outOffset);
                }
                else
                {
                    if (offset > 0)
                    {
                        t = new byte[len];
                        Array.Copy(inArray, offset, t, 0, t.Length);
                    }

                    if (outOffset > 0)
                        o = new byte[len];

                    status = BCryptNative.K(hKey, t, len, IntPtr.Zero, mIV, mIVLength, o, o.Length, out outWritten, 0);
                    if (status != 0)
                        throw new PgpException(1005, "Encrypt Error: " + status);

                    // Only outWritten bytes are copied back, placing the result at outOffset in
                    // the caller's array.
                    if (outOffset > 0)
                        Array.Copy(o, 0, outArray, outOffset, outWritten);
                }

                // Both positions advance so the padding step below reads the rem leftover bytes
                // and writes after the encrypted bulk.
                offset += outWritten;
                outOffset += outWritten;
            }

            //
            // Padding Loop
            //
            if (final && this.mPaddingMode != PaddingMode.None)
            {
                // The final block holds the rem leftover bytes followed by 16 - rem bytes of
                // padding, e.g. 8 data bytes and eight 0x08 bytes for PKCS7; with rem 0 it is a
                // whole block of padding.
                t = new byte[16];
                Array.Copy(inArray, offset, t, 0, rem);
                ppad(t, rem, 16 - rem, mPaddingMode);

                if (bIsCTR)
                {
                    outWritten = ProcessCTR(t, 0, t.Length, t, 0);
                }
                else
                {
                    status = BCryptNative.K(hKey, t, t.Length, IntPtr.Zero, mIV, mIVLength, t, t.Length, out outWritten, 0);
                    if (status != 0)
                        throw new PgpException(1005, "Encrypt Error: " + status);
                }

                // The padded block is transformed in place in t, then copied after the bulk output
                // and counted in the returned total.
                Array.Copy(t, 0, outArray, outOffset, outWritten);
                totalWritten += outWritten;
            }

            return totalWritten;
        }
        /// <summary>
        /// Decrypts count bytes, which must be whole blocks, into outArray at outOffset and returns
        /// the bytes kept. On a final call with padding the decrypted bytes are re-read from
        /// outArray, stripped by PPad and written back shorter, so the return value can be less
        /// than count.
        /// </summary>
        public int DecryptBlocks(byte[] inArray, int offset, int count, byte[] outArray, int outOffset, bool final)
        {
            int status = 0;
            bool bIsCTR = (mCipherMode == CipherModeCTR);
            int outWritten = 0;
            int totalWritten = 0;

            if (mCipherMode == CipherModeXTS)
            {
                return TransformSector(inArray, offset, count, outArray, outOffset, mOffset, false, final);
            }

            // Returning before the checks lets an empty final call succeed without any output
            // room.
            if (count == 0)
                return 0;

            //
            // Decrypt Loop
            //
            if (final && (outArray.Length - outOffset) < m_iInputBlockSize)
                throw new PgpException(1005, "The output buffer is too small.");

            //
            // count should be a multiple of m_iInputBlockSize
            //
            if ((count % m_iInputBlockSize) > 0)
                throw new PgpException(1005, "Length must be a multiple of InputBlockSize.");

            // As in EncryptBlocks, arrays are copied only when an offset is nonzero because the
            // native call takes no offsets.
            byte[] t = inArray;
            byte[] o = outArray;

            int len = count;
            for (totalWritten = 0; totalWritten < len; totalWritten += outWritten)
            {
                len = count - totalWritten;

                if (bIsCTR)
                {
                    // The output position here is outOffset plus the bytes already written, while
                    // offset itself advances after each pass.
                    outWritten = ProcessCTR(inArray, offset, len, outArray, outOffset + totalWritten);
                }
                else
                {
                    if (offset > 0)
                    {
                        t = new byte[len];
                        Array.Copy(inArray, offset, t, 0, t.Length);
                    }

                    if (outOffset > 0)
                        o = new byte[len];

                    status = BCryptNative.L(hKey, t, len, IntPtr.Zero, mIV, mIVLength, o, o.Length, out outWritten, 0);
                    if (status != 0)
                        throw new PgpException(1005, "Decrypt Error: " + status);

                    if (outOffset > 0)
                        Array.Copy(o, 0, outArray, outOffset + totalWritten, outWritten);
                }

                offset += outWritten;
            }

            //
            // Padding Loop
            //
            if (final && this.mPaddingMode != PaddingMode.None)
            {
                // The whole decrypted run is unpadded, e.g. 48 bytes ending in 0x08 under PKCS7
                // become 40, and those 40 bytes overwrite the start of the output region.
                byte[] c = new byte[totalWritten];
                Array.Copy(outArray, outOffset, c, 0, c.Length);
                c = PPad(c, 0, c.Length, this.mPaddingMode);
                Array.Copy(c, 0, outArray, outOffset, c.Length);
                totalWritten = c.Length;
            }

            return totalWritten;
        }

        /// <summary>
        /// CTR mode: encrypts successive counter blocks and XORs them with the input.
        /// </summary>
        /// <param name="inArray"></param>
        /// <param name="offset"></param>
        /// <param name="count"></param>
        /// <param name="outArray"></param>
        /// <param name="outOffset"></param>
        /// <returns></returns>
        private int ProcessCTR(byte[] inArray, int offset, int count, byte[] outArray, int outOffset)
        {
            // outWritten is the caller's byte count and caps the result, since the keystream is
            // produced in whole blocks.
            int totalWritten = 0;
            int outWritten = count;

            // Rounds up to whole blocks: 20 bytes with 16-byte blocks give 2 blocks and 32
            // keystream bytes.
            long numBlocks = (count + m_iInputBlockSize - 1) / m_iInputBlockSize;
            int numBytes = (int)(numBlocks * m_iInputBlockSize);

            // The scratch buffer only grows, so later calls reuse it while it is large enough.
            if (counter.Length < numBytes)
            {
                counter = new byte[numBytes];
            }

            //
            // One counter block per data block, the counter is incremented after each copy.
            //
            for (int i = 0; i < numBlocks; i++)
            {
                // mIV holds the next counter value, and advancing it here keeps the keystream
                // continuous across calls; a call using 2 blocks leaves mIV two higher even when
                // only part of the last block is used.
                Array.Copy(mIV, 0, counter, i * m_iInputBlockSize, m_iInputBlockSize);
                IncrementCTR(mIV, 1);
            }

            // All counter blocks go through one call with no IV, under the same mode string as
            // ECB, with counter as both input and output.
            int status = BCryptNative.K(hKey, counter, numBytes, IntPtr.Zero, null, 0, counter, numBytes, out totalWritten, 0);
            if (status != 0)
                throw new PgpException(1005, "ProcessCTR Error: " + status);

            if (totalWritten > outWritten)
                totalWritten = outWritten;

            for (int i = 0; i < totalWritten; i++)
            {
                // Positions are read before they are written, so inArray and outArray may be the
                // same array with equal offsets, as in EncryptBlocks' padding step.
                outArray[i + outOffset] = (byte)(inArray[i + offset] ^ counter[i]);
            }

            return (totalWritten);
        }

        /// <summary>
        /// Increment counter by value. Value can be 1 or the inputblocksize.
        /// </summary>
        /// <param name="counter"></param>
        /// <param name="value"></param>
        private void IncrementCTR(byte[] counter, int value)
        {
            // Treats the array as a big-endian number and adds value starting from the last byte.
            int pos;

            //
            // simple case for incrementing by 1. This is most common.
            //
            if (value == 1)
            {
                // The carry ripples left through 0xFF bytes: ...0x12 0xFF becomes ...0x13 0x00,
                // and an all-0xFF counter wraps to all zeros.
                for (pos = counter.Length - 1; pos >= 0; pos--)
                {
                    if ((counter[pos] & 0xff) == 0xff)
                    {
                        counter[pos] = 0;
                    }
                    else
                    {
                        counter[pos]++;
                        break;
                    }
                }
            }
            else
            {
                // General add: each byte takes the low 8 bits of what remains of value plus any
                // carry. For value 0x110 and a last byte 0xF5: 0xF5 + 0x10 = 0x105, so the byte
                // becomes 0x05 and the remaining 1 becomes 2; the next byte gains 2 and, with
                // nothing left, the loop stops.
                for (pos = counter.Length - 1; pos >= 0; pos--)
                {
                    int val = value & 0xff;
                    value = value >> 8;

                    int temp = counter[pos];
                    if ((temp + val) > 0xff)
                    {
                        counter[pos] = (byte)((temp + val) & 0xff);
                        value++;
                    }
                    else
                    {
                        counter[pos] += (byte)val;
                        if (value == 0)
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Encrypts or decrypts count bytes as XTS, with iCounter as the number of the first data
        /// unit, and returns the bytes produced. mOffset then advances by the units processed, e.g.
        /// 1024 bytes with 512-byte units add 2. A trailing partial block is allowed only when last
        /// is set, and the fallback path handles it by ciphertext stealing.
        /// </summary>
        public int TransformSector(byte[] inArray, int offset, int count, byte[] outArray, int outOffset, long iCounter, bool encrypt, bool last)
        {
            int status = 0;
            int outWritten = 0;
            
            if (count == 0)
                return 0;

            // XTS needs at least one full 16-byte block.
            if (count < 16)
                throw new PgpException(1005, "Invalid Input.");

            byte[] t = inArray;
            byte[] o = outArray;

            if (offset > 0)
            {
                t = new byte[count];
                Array.Copy(inArray, offset, t, 0, t.Length);
            }

            if (outOffset > 0)
            {
                o = new byte[count];
            }

            if (xtsSupported)
            {
                // The data unit number is passed as an 8-byte IV in BitConverter's machine byte
                // order.
                byte[] IV = System.BitConverter.GetBytes(iCounter);

                if (encrypt)
                {
                    status = BCryptNative.K(hKey, t, count, IntPtr.Zero, IV, IV.Length, o, count, out outWritten, 0);
                }
                else
                {
                    status = BCryptNative.L(hKey, t, count, IntPtr.Zero, IV, IV.Length, o, count, out outWritten, 0);
                }

                if (status != 0)
                    throw new PgpException(1005, "Encrypt Error: " + status);

                if (outOffset > 0)
                    Array.Copy(o, 0, outArray, outOffset, count);

                mOffset += outWritten / size;

                return outWritten;

            }

            //
            // if here, use AES encryption per P1619
            long tweak = iCounter + 0;
            int cbRet = 0;
            int outBytes = 0;

            //
            // written out as in IEEE spec
            //
            int n = count / 16;  // num blocks
            // n counts whole blocks and b the trailing bytes: 40 bytes give n 2 and b 8.
            int b = count % 16;  // extra bytes
            
            // Only the last call may end in a partial block, because stealing needs the preceding
            // whole block in the same call.
            if (b > 0 && !last)
                throw new PgpException(1005, "Length is not a multiple of InputBlockSize.");

            // m is the number of blocks given plain XOR-encrypt-XOR; with a partial tail the last
            // whole block is held back for stealing, so 40 bytes give m 1.
            int m = (b == 0) ? n : n - 1;
            
            byte[] T = new byte[16];
            // CC holds one 16-byte tweak per block including the partial one: 40 bytes need 48.
            byte[] CC = new byte[(count + 16 - 1) / 16 * 16];

            int j;
            for (j = 0; j < n || j == 0; j++)
            {

                // A fresh tweak starts at each data unit boundary, every size / 16 blocks (32
                // blocks for 512-byte units): T is cleared, StringUtil.f is given the current unit
                // number and T, T is encrypted with hKey2, and tweak advances for the next unit.
                if (j % (size / 16) == 0)
                {
                    Array.Clear(T, 0, T.Length);
                    StringUtil.f(tweak++, T, 0, 8);

                    status = BCryptNative.K(hKey2, T, T.Length, IntPtr.Zero, null, 0, T, T.Length, out outWritten, 0);
                    if (status != 0)
                        throw new PgpException(1005, "Encrypt Error: " + status);
                }

                Array.Copy(T, 0, CC, j * 16, 16);
                // Each block's tweak is copied out before Mul2 is called on T, and T then serves
                // the next block.
                Mul2(T);
            }

            // With a partial tail the loop has left j at n, so the tweak after the last whole
            // block fills the final CC slot.
            if (b > 0)
            {
                Array.Copy(T, 0, CC, j * 16, 16);
            }

            /// 23. For m-1, set A = A xor TBC
            for (j = 0; j < m; j++)
            {
                // First XOR of XOR-encrypt-XOR for the m ordinary blocks, written into o.
                int jj = j * 16;
                o[jj + 0] = (byte)(t[jj + 0] ^ CC[jj + 0]);
                o[jj + 1] = (byte)(t[jj + 1] ^ CC[jj + 1]);
                o[jj + 2] = (byte)(t[jj + 2] ^ CC[jj + 2]);
                o[jj + 3] = (byte)(t[jj + 3] ^ CC[jj + 3]);
                o[jj + 4] = (byte)(t[jj + 4] ^ CC[jj + 4]);
                o[jj + 5] = (byte)(t[jj + 5] ^ CC[jj + 5]);
                o[jj + 6] = (byte)(t[jj + 6] ^ CC[jj + 6]);
                o[jj + 7] = (byte)(t[jj + 7] ^ CC[jj + 7]);
                o[jj + 8] = (byte)(t[jj + 8] ^ CC[jj + 8]);
                o[jj + 9] = (byte)(t[jj + 9] ^ CC[jj + 9]);
                o[jj + 10] = (byte)(t[jj + 10] ^ CC[jj + 10]);
                o[jj + 11] = (byte)(t[jj + 11] ^ CC[jj + 11]);
                o[jj + 12] = (byte)(t[jj + 12] ^ CC[jj + 12]);
                o[jj + 13] = (byte)(t[jj + 13] ^ CC[jj + 13]);
                o[jj + 14] = (byte)(t[jj + 14] ^ CC[jj + 14]);
                o[jj + 15] = (byte)(t[jj + 15] ^ CC[jj + 15]);
            }

            /// 24. Encrypt or Decrypt m-1
            if (encrypt)
                status = BCryptNative.K(hKey, o, m * 16, IntPtr.Zero, null, 0, o, m * 16, out outWritten, 0);
            else
                status = BCryptNative.L(hKey, o, m * 16, IntPtr.Zero, null, 0, o, m * 16, out outWritten, 0);
            if (status != 0)
            {
                throw new PgpException(1005, "Encrypt Error: " + status);
            }

            // outBytes starts with the m * 16 bytes of the batched call above, which ran with no
            // IV.
            outBytes += outWritten;

            // CC output 2nd half of loop
            /// 26. For m-1, set A = A xor TBC
            for (j = 0; j < m; j++)
            {
                // The second XOR with the same tweaks completes each ordinary block.
                int jj = j * 16;
                o[jj + 0] ^= CC[jj + 0];
                o[jj + 1] ^= CC[jj + 1];
                o[jj + 2] ^= CC[jj + 2];
                o[jj + 3] ^= CC[jj + 3];
                o[jj + 4] ^= CC[jj + 4];
                o[jj + 5] ^= CC[jj + 5];
                o[jj + 6] ^= CC[jj + 6];
                o[jj + 7] ^= CC[jj + 7];
                o[jj + 8] ^= CC[jj + 8];
                o[jj + 9] ^= CC[jj + 9];
                o[jj + 10] ^= CC[jj + 10];
                o[jj + 11] ^= CC[jj + 11];
                o[jj + 12] ^= CC[jj + 12];
                o[jj + 13] ^= CC[jj + 13];
                o[jj + 14] ^= CC[jj + 14];
                o[jj + 15] ^= CC[jj + 15];
            }

            /// 27. If b == 0 go to step 33
            if (b != 0)
            {
                // Ciphertext stealing over the last whole block and the b-byte tail. In the
                // 40-byte example m is 1, so block m covers bytes 16 to 31 and the tail bytes 32
                // to 39.
                byte[] Cm1 = new byte[16];

                int pp;

                /// 29. If encrypting set PP = m*16, CP = (m+1)*16, else PP = (m+1)*16, CP = m*16
                if (encrypt)
                {
                    // Encrypting, the last whole block uses its own tweak slot m and the rebuilt
                    // final block uses slot m + 1; decrypting swaps them so the tweak order used
                    // in encryption is undone.
                    pp = m * 16;
                    cbRet = (m + 1) * 16;
                }
                else
                {
                    cbRet = m * 16;
                    pp = (m + 1) * 16;
                }

                // Block m is transformed with tweak pp into o at m * 16 as an intermediate result.
                for (int i = 0; i < 16; i++)
                    o[i + m * 16] = (byte)(t[i + m * 16] ^ CC[i + pp]);

                Array.Copy(o, m * 16, Cm1, 0, 16);

                if (encrypt)
                    status = BCryptNative.K(hKey, Cm1, 16, IntPtr.Zero, null, 0, Cm1, Cm1.Length, out outWritten, 0);
                else
                    status = BCryptNative.L(hKey, Cm1, 16, IntPtr.Zero, null, 0, Cm1, Cm1.Length, out outWritten, 0);

                if (status != 0)
                    throw new PgpException(1005, "Encrypt Error: " + status);

                outBytes += outWritten;
                for (int i = 0; i < 16; i++)
                    o[i + m * 16] = (byte)(Cm1[i] ^ CC[i + pp]);

                byte[] Pm1 = Cm1;

                // The tail's b input bytes are joined with the intermediate block's last 16 - b
                // bytes, while the intermediate block's first b bytes move to the tail position as
                // the short final output.
                for (int i = 0; i < b; i++)
                {
                    Pm1[i] = t[i + (m + 1) * 16];
                    o[i + (m + 1) * 16] = o[i + m * 16];
                }

                for (int i = b; i < 16; i++)
                {
                    Pm1[i] = o[i + m * 16];
                }

                for (int i = 0; i < 16; i++)
                {
                    Pm1[i] ^= CC[i + cbRet];
                }

                if (encrypt)
                {
                    status = BCryptNative.K(hKey, Pm1, 16, IntPtr.Zero, null, 0, Pm1, 16, out outWritten, 0);
                }
                else
                {
                    status = BCryptNative.L(hKey, Pm1, 16, IntPtr.Zero, null, 0, Pm1, 16, out outWritten, 0);
                }

                if (status != 0)
                    throw new PgpException(1005, "Encrypt Error: " + status);

                // Only b bytes are added here: the rebuilt block replaces the intermediate one at
                // m * 16 and the tail holds b stolen bytes, so the 40-byte example returns 16 + 16
                // + 8 = 40.
                outBytes += b;

                for (int i = 0; i < 16; i++)
                {
                    // The rebuilt block, transformed with tweak cbRet, becomes the output at m *
                    // 16.
                    o[i + m * 16] = (byte)(Pm1[i] ^ CC[i + cbRet]);
                }
            }

            mOffset += outBytes / size;

            // o is a temporary array when outOffset is nonzero, so count bytes are copied into
            // place.
            if (outOffset > 0)
                Array.Copy(o, 0, outArray, outOffset, count);

            return outBytes;
        }
        /// <summary>
        /// Called only by TransformSector's fallback path to move T on to the next block's tweak.
        /// </summary>
        private void Mul2(byte[] T)
        {
            nsoftware.Sys.Internal.Public.SystemCrypto.Mul2(T);
		}

        /// <summary>
        /// Releases the key and provider handles.
        /// </summary>
        public void Dispose()
        {
            // Handles are zeroed on release, and suppressing finalization skips the finalizer's
            // repeat call.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            // Keys are released before the provider handle they were created from.
            Dispose_Key();

            if (hAesProv != IntPtr.Zero)
            {
                BCryptNative.o(this.hAesProv, 0);
                this.hAesProv = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Each handle or buffer is freed only when nonzero and then zeroed, so repeated calls, or
        /// a call before any key exists, do nothing extra.
        /// </summary>
        private void Dispose_Key()
        {
            if (hKey != IntPtr.Zero)
            {
                BCryptNative.h(this.hKey);
                hKey = IntPtr.Zero;
            }

            if (pbKeyObject != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(pbKeyObject);
                pbKeyObject = IntPtr.Zero;
            }

            if (hKey2 != IntPtr.Zero)
            {
                BCryptNative.h(this.hKey2);
                hKey2 = IntPtr.Zero;
            }

            if (pbKeyObject2 != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(pbKeyObject2);
                pbKeyObject2 = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Writes size bytes of padding into block from offset. With size 11: PKCS7 writes eleven
        /// 0x0B bytes, ANSIX923 ten zeros then 0x0B, Zeros eleven zeros, and ISO10126 passes the
        /// first ten to CryptoHelper.n before setting the last to 0x0B. None, or a size of 0,
        /// writes nothing.
        /// </summary>
        private static void ppad(byte[] block, int offset, int size, PaddingMode mode)
        {
            int i;

            if (size > 0)
            {
                switch (mode)
                {
                    case PaddingMode.ISO10126:
                        CryptoHelper.n(block, offset, size - 1);
                        block[offset + size - 1] = (byte)(size & 0xff);
                        break;
                    case PaddingMode.ANSIX923:
                        for (i = 0; i < size - 1; i++)
                            block[offset + i] = 0;
                        block[offset + size - 1] = (byte)(size & 0xff);
                        break;
                    case PaddingMode.Zeros:
                        for (i = 0; i < size; i++)
                            block[offset + i] = 0;
                        break;
                    case PaddingMode.PKCS7:
                        for (i = 0; i < size; i++)
                        {
                            block[offset + i] = (byte)(size & 0xff);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Returns a copy of block without its padding. ISO10126, ANSIX923 and PKCS7 take the pad
        /// length from the last byte; Zeros counts trailing zero bytes, so 48 bytes ending in five
        /// zeros keep 43. A pad length above size throws, and an empty input gives an empty result.
        /// </summary>
        private static byte[] PPad(byte[] block, int offset, int size, PaddingMode mode)
        {

            int paddedLength = 0;
            byte[] res;

            if (size > 0)
            {
                switch (mode)
                {
                    case PaddingMode.ISO10126:
                        byte iso = block[offset + size - 1];
                        paddedLength = (int)iso;
                        paddedLength = (int)iso;
                        break;
                    case PaddingMode.ANSIX923:
                        byte ans = block[offset + size - 1];
                        paddedLength = (int)ans;
                        paddedLength = (int)ans;
                        break;
                    case PaddingMode.Zeros:
                        while (size > paddedLength && block[offset + size - paddedLength - 1] == 0)
                        {
                            paddedLength++;
                        }
                        break;
                    case PaddingMode.PKCS7:
                        byte pk7 = block[offset + size - 1];
                        paddedLength = (int)pk7;
                        paddedLength = (int)pk7;
                        break;
                }

                if (paddedLength > size)
                    throw new PgpException(1002, "Invalid padding. This may be an indication that the key is incorrect.");
            }

            res = new byte[size - paddedLength];
            Array.Copy(block, offset, res, 0, res.Length);

            return res;
        }

        private CipherMode mCipherMode;
        private PaddingMode mPaddingMode;
        /// <summary>
        /// IV for chained modes and, in counter mode, the next counter value; null for ECB.
        /// </summary>
        private byte[] mIV;
        private int mIVLength;
        /// <summary>
        /// Number of the next XTS data unit, starting at 0 and advanced by TransformSector;
        /// EncryptBlocks and DecryptBlocks pass it as iCounter.
        /// </summary>
        private long mOffset;
        /// <summary>
        /// XTS data unit size in bytes, set by ImportKey.
        /// </summary>
        private int size;
        /// <summary>
        /// Set by the static constructor's probe and shared by all instances.
        /// </summary>
        private static bool xtsSupported;
        private int m_iInputBlockSize = 16;  // either 16, 1
        private IntPtr hAesProv = IntPtr.Zero;
        private IntPtr hKey = IntPtr.Zero;
        private IntPtr pbKeyObject = IntPtr.Zero;
        /// <summary>
        /// Tweak key used only by the XTS fallback; stays zero otherwise.
        /// </summary>
        private IntPtr hKey2 = IntPtr.Zero;
        private IntPtr pbKeyObject2 = IntPtr.Zero;
        /// <summary>
        /// Keystream scratch for ProcessCTR, replaced with a larger array when needed.
        /// </summary>
        private byte[] counter = ClientConstants.zh;  // block counter cipher mode
    }
}
