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
			readonly CipherMode mode;
			readonly PaddingMode padding;
			readonly bool encrypt;
			readonly int bs;
			readonly byte[] reg;   // CFB/CBC register
			readonly byte[] tmp;

			public Transform(PgpBlockCipher owner, byte[] key, byte[] iv, bool encrypt) {
				engine = owner.CreateEngine();
				mode = owner.Mode;
				padding = owner.Padding;
				this.encrypt = encrypt;
				bs = engine.GetBlockSize();
				if (key == null) key = owner.Key;
				bool engineEncrypts = mode == CipherMode.CFB || mode == CipherMode.OFB || encrypt;
				engine.Init(engineEncrypts, new KeyParameter(key));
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
				if (mode == CipherMode.CFB || mode == CipherMode.OFB) {
					byte[] r = new byte[inputCount];
					for (int i = 0; i < inputCount; i += bs) Block(input, inputOffset + i, r, i, Math.Min(bs, inputCount - i));
					return r;
				}
				byte[] data = input;
				int off = inputOffset, count = inputCount;
				if (encrypt && padding == PaddingMode.PKCS7) {
					int pad = bs - count % bs;
					data = new byte[count + pad];
					Buffer.BlockCopy(input, inputOffset, data, 0, count);
					for (int i = count; i < data.Length; i++) data[i] = (byte)pad;
					off = 0; count = data.Length;
				} else if (count % bs != 0) {
					if (padding != PaddingMode.Zeros) throw new CryptographicException("Input is not a whole number of blocks.");
					data = new byte[count + bs - count % bs];
					Buffer.BlockCopy(input, inputOffset, data, 0, count);
					off = 0; count = data.Length;
				}
				byte[] o = new byte[count];
				TransformBlock(data, off, count, o, 0);
				if (!encrypt && padding == PaddingMode.PKCS7 && count > 0) {
					int pad = o[count - 1];
					if (pad < 1 || pad > bs) throw new CryptographicException("Bad padding.");
					Array.Resize(ref o, count - pad);
				}
				return o;
			}

			/// <summary>One block (or, in CFB/OFB, a final partial block of n bytes).</summary>
			void Block(byte[] input, int inOff, byte[] output, int outOff, int n) {
				switch (mode) {
					case CipherMode.CFB:
						engine.ProcessBlock(reg, 0, tmp, 0);
						for (int i = 0; i < n; i++) {
							byte c = input[inOff + i];
							byte p = (byte)(c ^ tmp[i]);
							output[outOff + i] = p;
							reg[i] = encrypt ? p : c;
						}
						break;
					case CipherMode.OFB:
						engine.ProcessBlock(reg, 0, tmp, 0);
						Buffer.BlockCopy(tmp, 0, reg, 0, bs);
						for (int i = 0; i < n; i++) output[outOff + i] = (byte)(input[inOff + i] ^ tmp[i]);
						break;
					case CipherMode.CBC:
						if (encrypt) {
							for (int i = 0; i < bs; i++) tmp[i] = (byte)(input[inOff + i] ^ reg[i]);
							engine.ProcessBlock(tmp, 0, output, outOff);
							Buffer.BlockCopy(output, outOff, reg, 0, bs);
						} else {
							byte[] c = new byte[bs];
							Buffer.BlockCopy(input, inOff, c, 0, bs);
							engine.ProcessBlock(c, 0, tmp, 0);
							for (int i = 0; i < bs; i++) output[outOff + i] = (byte)(tmp[i] ^ reg[i]);
							Buffer.BlockCopy(c, 0, reg, 0, bs);
						}
						break;
					default:
						engine.ProcessBlock(input, inOff, output, outOff);
						break;
				}
			}
		}
	}
}
