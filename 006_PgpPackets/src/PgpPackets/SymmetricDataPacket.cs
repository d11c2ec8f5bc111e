/*
 * Implements the OpenPGP tag 9 packet: CFB-encrypted data with no integrity check, using OpenPGP's
 * resynchronising CFB. After the blockSize + 2 prefix, the cipher restarts with ciphertext bytes 2
 * to blockSize + 1 as its IV. Whole-buffer work uses Encrypt or Decrypt. Streaming decryption runs
 * StartDecryption and then FillInputBuffer; streaming encryption runs StartEncryption,
 * CompressPendingBytes and FinishCompression. These share cipher, blockSize and the buffers.
 * Nothing is hashed and no trailer is held back.
 */
using System;
using System.Security.Cryptography;
using nsoftware.MeltaBex;

namespace PgpPackets
{

/// <summary>
/// A class represents symmetrically encrypted data without a Modification Detection Code.
/// </summary>
internal sealed class SymmetricDataPacket : CompressionStreamBase
{
    private int blockSize;

    private ICryptoTransform cipher;

    private ByteBuffer2 prefix = new ByteBuffer2();

    /// <summary>
    /// Ciphertext waiting to be decrypted; a partial block stays here between FillInputBuffer
    /// calls.
    /// </summary>
    private ByteBuffer2 pendingInput = new ByteBuffer2();

    /// <summary>
    /// Ciphertext body: the prefix and data produced by StartEncryption and Encrypt, or the body
    /// read by OnComplete.
    /// </summary>
    private ByteBuffer2 encryptedData = new ByteBuffer2();

    public SymmetricDataPacket() {
        this.SetTag((int)(9));
    }

    public override int GetFormatVersion()
    {
        return (0);
    }

    // Decryption functions
    public void StartDecryption(byte[] key, int keyLength, int algorithm)
    {
        try
        {
            SymmetricAlgorithm symmetric = ArmorUtil.K(algorithm);
            ArmorUtil.n(symmetric,CipherMode.CFB);
            ArmorUtil.q(symmetric,PaddingMode.None);
            blockSize = ArmorUtil.A(symmetric) / 8;
            cipher = symmetric.CreateDecryptor(key,new byte[blockSize]);
            int prefixLength = blockSize + 2;
            int headerLength = blockSize * 2;
            byte[] header = new byte[headerLength];
            int read;
            bool fromPacket = !HasInputSource();
            if (!fromPacket)
            {
                read = 0;
                read = ReadFromSource(header, headerLength);
                // A single read is made here, so a short read directly reduces headerLength.
                headerLength = ArmorUtil.MinInt(headerLength, read);
            }
            else
            {
                headerLength = ArmorUtil.MinInt(headerLength, GetLength());
                ArmorUtil.w(GetBytes(), (int)(0), header,(int) (0), headerLength);
            }
            if (headerLength < prefixLength) throw new PgpException(130, "Not enough data.");
            byte[] decrypted = new byte[headerLength];
            cipher.TransformBlock(header, 0, headerLength, decrypted, 0);
            ByteBuffer2 check = new ByteBuffer2();
            check.e(decrypted);
            // With 8-byte blocks the prefix is 10 bytes, so positions 7 and 6 are compared with 9
            // and 8.
            if ((check.Lv(prefixLength - 3) != check.Lv(prefixLength - 1)) || (check.Lv(prefixLength - 4) != check.Lv(prefixLength - 2)))
            {
                throw new PgpException(130, "The key is invalid.");
            }
            cipher = symmetric.CreateDecryptor(key, StringUtil.s(header, 2, blockSize));
            prefix.X(header, headerLength);
            prefix.LW(prefixLength);
            // When streaming, the header ciphertext past the prefix goes to pendingInput so
            // FillInputBuffer decrypts it with the restarted cipher.
            if (HasInputSource())
            {
                pendingInput.LP(prefix);
                prefix.j();
            }
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    public void Decrypt(byte[] key, int keyLength, int algorithm, ByteBuffer2 output)
    {
        try
        {
            StartDecryption(key, keyLength, algorithm);
            // Skips the prefix: with 8-byte blocks, decryption starts at offset 10 of GetBytes()
            // and covers GetLength() - 10 bytes.
            byte[] tmp = cipher.TransformFinalBlock(GetBytes(), (int)(blockSize + 2), (int)(GetLength() - blockSize - 2));
            output.e(tmp);
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

	// Encryption functions
    public void StartEncryption(byte[] key, int keyLength, int algorithm) {
        try
        {
            SymmetricAlgorithm symmetric = ArmorUtil.K(algorithm);
            ArmorUtil.n(symmetric, System.Security.Cryptography.CipherMode.CFB);
            ArmorUtil.q(symmetric, System.Security.Cryptography.PaddingMode.None);
            blockSize = ArmorUtil.A(symmetric) / 8;
            ByteBuffer2 random = new ByteBuffer2();
            ArmorUtil.o(random, (blockSize + 2));
            random.D((random.C() - 1), random.Lv((random.C() - 3)));
            random.D((random.C() - 2), random.Lv((random.C() - 4)));
            prefix.LP(random);
            cipher = symmetric.CreateEncryptor(key, (new byte[blockSize]));
            encryptedData.e(cipher.TransformFinalBlock(prefix.m(), 0, prefix.C()));
            cipher = symmetric.CreateEncryptor(key, StringUtil.s(encryptedData.m(), (int)(2), blockSize));
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Encrypts data in one TransformFinalBlock after the encrypted prefix. CFB without padding
    /// keeps lengths, so 100 bytes with 16-byte blocks give 18 + 100 ciphertext bytes.
    /// </summary>
    public void Encrypt(byte[] key, int keyLength, int algorithm, byte[] data, int dataLength) {
        try
        {
            StartEncryption(key, keyLength, algorithm);
            encryptedData.P(cipher.TransformFinalBlock(data, (int)(0), (int)(dataLength)));
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Makes one read per call. Whole blocks are decrypted straight into inputBuffer. On the last
    /// pass, when the total stays below 131072, all pending bytes including a partial block are
    /// finished with TransformFinalBlock.
    /// </summary>
    protected internal override void FillInputBuffer()
    {
        this.readPosition = 0;
        bufferedCount = 0;
        byte[] chunk = new byte[131072];
        bool last = !HasMoreBytes();
        int read = 0;
        read = ReadFromSource(chunk, (int)(131072));
        // If GetDeclaredLength() is zero while bytes remain, this pass is also treated as the
        // last.
        bool flag = last || GetDeclaredLength() != 0;
        if (!flag) last = true;
        flag = read <= 0;
        if (!flag)
        {
            pendingInput.k(chunk, (int)(read));
        }
        flag = pendingInput.C() <= 0;
        if (!flag)
        {
            try
            {
                // Example: 50 pending bytes with 16-byte blocks decrypt 48, and 2 wait for the
                // next call.
                int blocks = pendingInput.C() / blockSize * blockSize;
                ByteBuffer2 output = new ByteBuffer2();
                flag = !last || !((blocks + bufferedCount) < 131072);
                if (!flag)
                {
                    output.e(cipher.TransformFinalBlock(pendingInput.m(),0, pendingInput.C()));
                    pendingInput.j();
                    ArmorUtil.w(output.m(), (int)(0),inputBuffer, (int)(bufferedCount), (int)(output.C()));
                    bufferedCount += output.C();
                }
                else
                {
                    cipher.TransformBlock(pendingInput.m(), 0, blocks,inputBuffer, (int)(bufferedCount));
                    pendingInput.LW(blocks);
                    bufferedCount += blocks;
                }
            }
            catch (Exception e)
            {
                throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
            }
        }
    }

    protected internal override void CompressPendingBytes()
    {
        int length;
        bool empty = prefix.C() <= 0;
        byte[] output;
        if (!empty)
        {
            prefix.j();
        }
        // Only whole blocks are encrypted: 50 buffered bytes with 16-byte blocks encrypt 48 and
        // keep 2 at the start of inputBuffer for the next call or FinishCompression.
        length = bufferedCount / blockSize * blockSize;
        empty = length <= 0;
        if (!empty)
        {
            output = new byte[length];
            try
            {
                cipher.TransformBlock(inputBuffer, 0,length, output, 0);
            }
            catch (Exception e)
            {
                throw new PgpException(e, 123, ArmorUtil.GetErrorMessage(123));
            }
            this.WritePacketData(output, length);
        }
        bufferedCount -= length;
        ArmorUtil.w(inputBuffer, (int)(length),inputBuffer, (int)(0), (int)(bufferedCount));
    }

    /// <summary>
    /// Encrypts whatever partial block is left with TransformFinalBlock and writes it as the last
    /// packet data.
    /// </summary>
    protected internal override void FinishCompression()
    {
        ByteBuffer2 output = new ByteBuffer2();
        try
        {
            ByteBuffer2 remaining = new ByteBuffer2();
            if (bufferedCount > 0)
            {
                remaining.k(inputBuffer, bufferedCount);
            }
            byte[] tmp = cipher.TransformFinalBlock(remaining.m(), 0, remaining.C());
            output.e(tmp);
        }
        catch (Exception e)
        {
            throw new PgpException(e, 123, ArmorUtil.GetErrorMessage(123));
        }
        this.WritePacketData(output.m(), output.C());
    }

    /// <summary>
    /// Without ciphertext, and with GetReadPos() false, there is no body to write, so error 113 is
    /// thrown.
    /// </summary>
    protected internal override void WriteBody(ByteBuffer2 output)
    {
        if (!((this.GetReadPos() || (encryptedData.C() > 0))))
        {
            throw new PgpException(113, ArmorUtil.GetErrorMessage(113));
        }
        else
        {
            output.k(encryptedData.m(), encryptedData.C());
        }
    }

    /// <summary>
    /// The whole body is ciphertext; unlike tag 18, this packet has no version byte.
    /// </summary>
    protected internal override void OnComplete()
    {
        encryptedData.j();
        this.CopyBody(encryptedData, -1);
    }

    public override string ToString()
    {
        // Streamed packets show "[Dynamic Data]", plus GetDeclaredLength() when reading from a
        // source; stored ones have their body formatted by ArmorUtil.L.
        base.ToString();
        this.body.L("\r\n\tEncrypted Data: ");
        if ((HasInputSource() || this.GetReadPos()))
        {
            this.body.L("[Dynamic Data]");
            if (HasInputSource())
            {
                this.body.L(", len = ");
                this.body.f(GetDeclaredLength());
            }
        }
        else
        {
            ArmorUtil.L(GetBytes(), GetLength(), this.body);
        }
        return (this.body.r());
    }
}

}
