using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;

namespace PgpPackets {
	/// <summary>
	/// The OpenPGP block ciphers (IDEA, TripleDES, CAST5, Blowfish, AES128/192/256, Twofish) as a
	/// SymmetricAlgorithm. CFB runs with a feedback of one whole block, as OpenPGP needs, and
	/// takes a final block of any length; ECB and CBC work on whole blocks.
	/// </summary>
	internal sealed class PgpBlockCipher : SymmetricAlgorithm {
		readonly string name;

		public PgpBlockCipher(string name) {
			this.name = (name ?? "").ToUpperInvariant();
			IBlockCipher e = CreateEngine();
			BlockSizeValue = e.GetBlockSize() * 8;
			FeedbackSizeValue = BlockSizeValue;
			LegalBlockSizesValue = new[] { new KeySizes(BlockSizeValue, BlockSizeValue, 0) };
			LegalKeySizesValue = new[] { new KeySizes(64, 448, 8) };
			KeySizeValue = DefaultKeyBits();
			ModeValue = CipherMode.CFB;
			PaddingValue = PaddingMode.None;
		}

		IBlockCipher CreateEngine() {
			switch (name) {
				case "IDEA": return new IdeaEngine();
				case "TRIPLEDES": case "3DES": return new DesEdeEngine();
				case "CAST5": case "CAST": return new Cast5Engine();
				case "BLOWFISH": return new BlowfishEngine();
				case "AES128": case "AES192": case "AES256": case "AES": return new AesEngine();
				case "TWOFISH": return new TwofishEngine();
				default: throw new CryptographicException("Unsupported symmetric algorithm: " + name);
			}
		}
		int DefaultKeyBits() {
			switch (name) {
				case "TRIPLEDES": case "3DES": case "AES192": return 192;
				case "AES256": case "TWOFISH": return 256;
				default: return 128;
			}
		}

		public override void GenerateIV() { IVValue = new byte[BlockSizeValue / 8]; }
		public override void GenerateKey() { KeyValue = new byte[KeySizeValue / 8]; CryptoHelper.k(KeyValue); }
		public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV) { return new Transform(this, rgbKey, rgbIV, true); }
		public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV) { return new Transform(this, rgbKey, rgbIV, false); }

		sealed class Transform : ICryptoTransform {
			readonly IBlockCipher engine;
			readonly bool encrypt;
			readonly int bs;
			readonly byte[] reg;   // CFB/CBC register
			readonly byte[] tmp;

			public Transform(PgpBlockCipher owner, byte[] key, byte[] iv, bool encrypt) {
				engine = owner.CreateEngine();
				this.encrypt = encrypt;
				bs = engine.GetBlockSize();
				if (key == null) key = owner.Key;
				if (owner.Mode != CipherMode.CFB || owner.Padding != PaddingMode.None) throw new CryptographicException("Only CFB without padding is supported.");
				engine.Init(true, new KeyParameter(key));
				reg = new byte[bs];
				tmp = new byte[bs];
				if (iv != null) Buffer.BlockCopy(iv, 0, reg, 0, Math.Min(bs, iv.Length));
			}

			public int InputBlockSize { get { return bs; } }
			public int OutputBlockSize { get { return bs; } }
			public bool CanTransformMultipleBlocks { get { return true; } }
			public bool CanReuseTransform { get { return false; } }
			public void Dispose() {}

			public int TransformBlock(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset) {
				if (inputCount % bs != 0) throw new CryptographicException("Input is not a whole number of blocks.");
				for (int i = 0; i < inputCount; i += bs) Block(input, inputOffset + i, output, outputOffset + i, bs);
				return inputCount;
			}

			public byte[] TransformFinalBlock(byte[] input, int inputOffset, int inputCount) {
				byte[] r = new byte[inputCount];
				for (int i = 0; i < inputCount; i += bs) Block(input, inputOffset + i, r, i, Math.Min(bs, inputCount - i));
				return r;
			}

			/// <summary>One CFB block (or a final partial block of n bytes).</summary>
			void Block(byte[] input, int inOff, byte[] output, int outOff, int n) {
				engine.ProcessBlock(reg, 0, tmp, 0);
				for (int i = 0; i < n; i++) {
					byte c = input[inOff + i];
					byte p = (byte)(c ^ tmp[i]);
					output[outOff + i] = p;
					reg[i] = encrypt ? p : c;
				}
			}
		}
	}
}
