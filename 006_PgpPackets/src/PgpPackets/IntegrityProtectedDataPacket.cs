/*
 * Implements an OpenPGP tag 18 packet (version 1): CFB-encrypted data followed by a modification
 * detection code trailer. Whole-buffer work goes through Encrypt or Decrypt, which run
 * InitEncryptor or InitDecryptor first. Streaming decryption calls InitDecryptor, then
 * FillInputBuffer repeatedly, then GetLength to check the trailer. Streaming encryption calls
 * InitEncryptor, then CompressPendingBytes repeatedly, then FinishCompression. The cipher,
 * IntegrityHash, prefix and decryptedData carry state across these calls, so an init method must
 * run before the others. The last 22 decrypted bytes are held back from the caller because they
 * are the trailer, not data.
 */
using System;
using System.Security.Cryptography;
using nsoftware.MeltaBex;

namespace PgpPackets
{

internal sealed class IntegrityProtectedDataPacket : CompressionStreamBase
{
    private int version;

    private int blockSize;

    /// <summary>
    /// Ciphertext bytes in pendingData that FillInputBuffer has not decrypted yet; between passes
    /// this is less than one block, because only whole blocks are decrypted until the last pass.
    /// </summary>
    private int pendingCount;

    /// <summary>
    /// Sized for one 131072-byte read plus the partial block carried over from the previous pass.
    /// </summary>
    private byte[] pendingData = new byte[262144];

    private ICryptoTransform cipher;

    /// <summary>
    /// Running digest over the prefix and plaintext. It is created by InitEncryptor or
    /// InitDecryptor and finished by GetLength when decrypting, or by Encrypt or FinishCompression
    /// when encrypting.
    /// </summary>
    internal System.Security.Cryptography.HashAlgorithm IntegrityHash;

    private ByteBuffer2 encryptedData = new ByteBuffer2();

    /// <summary>
    /// When encrypting, holds the blockSize + 2 random prefix that goes ahead of the first
    /// plaintext; when decrypting, receives the decrypted header.
    /// </summary>
    private ByteBuffer2 prefix = new ByteBuffer2();

    /// <summary>
    /// Plaintext produced while streaming; FillInputBuffer leaves its final 22 bytes here for
    /// GetLength to check as the trailer.
    /// </summary>
    private ByteBuffer2 decryptedData = new ByteBuffer2();

    /// <summary>
    /// Version 1 is the only version OnComplete accepts; blockSize stays 0 until an init method
    /// runs.
    /// </summary>
    public IntegrityProtectedDataPacket()
    {
        this.SetTag((int)(18));
        this.version = 1;
        this.blockSize = 0;
        this.pendingCount = 0;
    }

    public new int ReadVersion()
    {
        this.Complete();
        return (this.version);
    }

    public new byte[] GetDeclaredLength()
    {
        this.Complete();
        return (encryptedData.m());
    }

    public new int GetLength2()
    {
        this.Complete();
        return (encryptedData.C());
    }

    public override int GetFormatVersion()
    {
        return (1);
    }

    /// <summary>
    /// Creates a CFB decryptor with a zero IV, decrypts the first 2 * blockSize ciphertext bytes
    /// and applies the OpenPGP quick check to the random prefix. The header comes from the input
    /// source when streaming, or from the stored body otherwise. Every failure, including the
    /// explicit checks, is rethrown as PgpException 130.
    /// </summary>
    public void InitDecryptor(byte[] key, int keyLength, int algorithm)
    {
        try
        {
            SymmetricAlgorithm symmetric = ArmorUtil.K(algorithm);
            ArmorUtil.n(symmetric,CipherMode.CFB);
            ArmorUtil.q(symmetric,PaddingMode.None);
            this.blockSize = ArmorUtil.A(symmetric) / 8;
            this.cipher = symmetric.CreateDecryptor(key, (new byte[this.blockSize]));
            ByteBuffer2 decrypted = new ByteBuffer2();
            // With 16-byte blocks the prefix is 18 bytes and the header is 32, so the quick check
            // compares positions 14 and 15 with 16 and 17.
            int prefixLength = this.blockSize + 2;
            int headerLength = this.blockSize * 2;
            byte[] header = new byte[headerLength];
            int read;
            if (HasInputSource())
            {
                read = 0;
                read = ReadFromSource(header, headerLength);
                // One read may return less than was asked for, so reading continues until the
                // header is full, the source has no more bytes, or a read returns nothing.
                if ((read < headerLength) && HasMoreBytes())
                {
                    int total = read;
                    byte[] chunk = new byte[headerLength];
                    while ((total < headerLength) && (HasMoreBytes() && (read > 0)))
                    {
                        read = ReadFromSource(chunk, headerLength - total);
                        if (read <= 0)
                        {
                            break;
                        }
                        ArmorUtil.w(chunk, 0, header, total, read);
                        total += read;
                    }
                    read = total;
                }
                // headerLength shrinks to what was actually obtained, so a short packet fails the
                // prefix-length test below.
                headerLength = ArmorUtil.MinInt(headerLength, read);
            }
            else
            {
                headerLength = ArmorUtil.MinInt(headerLength, this.GetLength2());
                ArmorUtil.w(GetDeclaredLength(), 0, header, 0, headerLength);
            }
            // Fewer than blockSize + 2 bytes cannot hold the prefix together with its two check
            // bytes.
            if (headerLength < prefixLength) throw new PgpException(130, "Not enough data.");
            byte[] decryptedHeader = new byte[headerLength];
            this.cipher.TransformBlock(header, 0, headerLength, decryptedHeader, 0);
            decrypted.e(decryptedHeader);
            // The last two prefix bytes must repeat the two before them; a mismatch means the key
            // or algorithm does not fit this data.
            if ((decrypted.Lv(prefixLength - 3) != decrypted.Lv(prefixLength - 1)) || (decrypted.Lv(prefixLength - 4) != decrypted.Lv(prefixLength - 2)))
            {
                throw new PgpException(130, "The key is invalid.");
            }
            // The digest starts with the prefixLength decrypted bytes, the same bytes the
            // encrypting side hashes first.
            this.IntegrityHash = ArmorUtil.o(2);
            ArmorUtil.t(this.IntegrityHash, decrypted.m(), prefixLength);
            this.prefix.LP(decrypted);
            this.prefix.LW(prefixLength);
            // When streaming, the rest of the decrypted header is passed to decryptedData, the
            // buffer FillInputBuffer drains, instead of staying in prefix.
            if (HasInputSource())
            {
                this.decryptedData.LP(this.prefix);
                this.prefix.j();
            }
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Decrypts a stored body in one pass. The caller still has to call GetLength afterwards,
    /// because that is where the MDC trailer is checked.
    /// </summary>
    public void Decrypt(byte[] key, int keyLength, int algorithm, ByteBuffer2 output)
    {
        try
        {
            InitDecryptor(key, keyLength, algorithm);
            // InitDecryptor has already decrypted the header, so output starts from prefix and
            // TransformFinalBlock continues on the same decryptor from offset.
            int offset = this.prefix.C() + this.blockSize + 2;
            output.LP(this.prefix);
            byte[] tmp = this.cipher.TransformFinalBlock(GetDeclaredLength(), offset, this.GetLength2() - offset);
            output.P(tmp);
            // Hashes everything before the 22 MDC bytes; GetLength adds the 0xD3 0x14 MDC header
            // and finishes the hash, as it does for streamed data.
            ArmorUtil.t(this.IntegrityHash, output.m(),(int)(output.C() - 22));
            this.decryptedData.X(output.LA(output.C() - 22),(int)(22));
            output.LY(output.C() - 22);
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Prepares encryption: a random blockSize + 2 prefix whose last two bytes repeat the two
    /// before them, so the decrypting side's quick check passes. It also creates a CFB encryptor
    /// with a zero IV and a fresh digest. Only CryptographicException is wrapped here.
    /// </summary>
    public void InitEncryptor(byte[] key, int keyLength, int algorithm)
    {
        try
        {
            SymmetricAlgorithm symmetric = ArmorUtil.K(algorithm);
            ArmorUtil.n(symmetric,CipherMode.CFB);
            ArmorUtil.q(symmetric,PaddingMode.None);
            this.blockSize = ArmorUtil.A(symmetric) / 8;
            ByteBuffer2 random = new ByteBuffer2();
            ArmorUtil.o(random, (this.blockSize + 2));
            // Mirrors the check in InitDecryptor: position C-1 against C-3, and C-2 against C-4.
            random.D(random.C() - 1, random.Lv(random.C() - 3));
            random.D(random.C() - 2, random.Lv(random.C() - 4));
            this.prefix.LP(random);
            this.cipher = symmetric.CreateEncryptor(key, new byte[this.blockSize]);
            this.IntegrityHash = ArmorUtil.o(2);
        }
        catch (CryptographicException ee)
        {
            throw new PgpException(ee, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Encrypts in one pass. Prefix, data and the two-byte MDC header are hashed in that order, the
    /// digest goes after the header, and the whole plaintext is encrypted with one
    /// TransformFinalBlock into encryptedData. With 16-byte blocks and 100 data bytes this gives 18
    /// + 100 + 2 + 20 = 140 ciphertext bytes.
    /// </summary>
    public void Encrypt(byte[] key, int keyLength, int algorithm, byte[] data, int dataLength)
    {
        try
        {
            this.InitEncryptor(key, keyLength, algorithm);
            ArmorUtil.t(this.IntegrityHash, this.prefix.m(), this.prefix.C());
            ArmorUtil.t(this.IntegrityHash, data, dataLength);
            byte[] mdcHeader = new byte[2];
            // 0xD3 followed by 20 is the OpenPGP header of the modification detection code packet,
            // and it is hashed before the digest is taken.
            mdcHeader[0] = 0xd3;
            mdcHeader[1] = 20;
            ArmorUtil.h(this.IntegrityHash, mdcHeader, 2);
            ByteBuffer2 plain = new ByteBuffer2();
            plain.k(this.prefix.m(), this.prefix.C());
            plain.k(data, dataLength);
            plain.k(mdcHeader, 2);
            ArmorUtil.C(this.IntegrityHash, plain);
            var tmp =  this.cipher.TransformFinalBlock(plain.m(),(int)(0), plain.C());
            this.encryptedData.e(tmp);
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    /// <summary>
    /// Checks the trailer after all data has been decrypted. decryptedData must hold exactly 22
    /// bytes starting with 0xD3, 20, and the remaining 20 bytes must equal the finished digest. A
    /// wrong length, a wrong header or a digest mismatch throws error 123.
    /// </summary>
    public new void GetLength()
    {
        bool modified = true;
        // modified starts true, so every path that skips the comparison ends in the exception.
        bool invalid = !(this.decryptedData.C() == 22);
        ByteBuffer2 hash;
        if (!invalid)
        {
            invalid = ((int) (this.decryptedData.Lv(0)) != 0xd3) || !((int) (this.decryptedData.Lv(1)) == 20);
            if (!invalid)
            {
                try
                {
                    ArmorUtil.h(this.IntegrityHash, this.decryptedData.m(), this.decryptedData.C() - 20);
                }
                catch (Exception e)
                {
                    throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
                }
                this.decryptedData.LW(2);
                hash = new ByteBuffer2();
                ArmorUtil.C(this.IntegrityHash, hash);
                modified = !(hash.e(this.decryptedData.m(),this.decryptedData.C()));
            }
        }
        if (modified)
        {
            throw new PgpException(123, "The decrypted data was modified.");
        }
        this.decryptedData.j();
    }

    /// <summary>
    /// Writes the one-byte version and then the ciphertext. With no ciphertext and GetReadPos()
    /// false there is no body to write, so error 113 is thrown.
    /// </summary>
    protected internal override void WriteBody(ByteBuffer2 output)
    {
        PgpPacketBase.WriteNumber(output, this.version, 1);
        if ((this.GetReadPos() || (encryptedData.C() > 0)))
        {
            output.k(encryptedData.m(), encryptedData.C());
        }
        else
        {
            throw new PgpException(113, ArmorUtil.GetErrorMessage(113));
        }
    }

    /// <summary>
    /// Reads a received body: the first byte is the version, and everything after it is kept as
    /// ciphertext in encryptedData. Any version other than 1 raises error 108.
    /// </summary>
    protected internal override void OnComplete()
    {
        this.version = this.ReadBytes(1);
        // We decrypt the protected data not here but in the decryption engine.
        if (this.version == 1)
        {
            encryptedData.j();
            this.CopyBody(encryptedData, -1);
        }
        else
        {
            ByteBuffer2 message = new ByteBuffer2();
            message.W("Do not support version ");
            message.f(this.version);
            message.L(" symmetrically encrypted integrity protected data packet.");
            throw new PgpException(108, message.r());
        }
    }

    /// <summary>
    /// One streaming decryption step. It reads up to 131072 ciphertext bytes per pass and decrypts
    /// whole blocks, looping until more than 22 plaintext bytes wait or input ends. All but the
    /// last 22 waiting bytes are copied to inputBuffer and hashed, so at end of input the 22 left
    /// are the trailer.
    /// </summary>
    protected internal override void FillInputBuffer()
    {
        bool last;
        bool flag;
        this.readPosition = 0;
        this.bufferedCount = 0;
        byte[] chunk = new byte[131072];
        last = !HasMoreBytes();
        int read = 0;
        do
        {
            read = ReadFromSource(chunk, (int)(131072));
            // If base.GetDeclaredLength() is zero while bytes remain, this pass is also treated as
            // the last.
            flag = last || base.GetDeclaredLength() != 0;
            if (!flag) last = true;
            flag = read <= 0;
            if (!flag)
            {
                ArmorUtil.w(chunk, 0, this.pendingData, this.pendingCount, read);
                this.pendingCount += read;
            }
            flag = this.pendingCount <= 0;
            if (!flag)
            {
                try
                {
                    // Rounds down to whole blocks: 100 pending bytes with 16-byte blocks gives 96,
                    // and 4 bytes carry over to the next pass.
                    int blocks = this.pendingCount / this.blockSize * this.blockSize;
                    // On the last pass, if blocks + bufferedCount stays below 131072, all pending
                    // bytes including a partial block go through TransformFinalBlock. Otherwise
                    // only whole blocks are decrypted.
                    flag = !last || !((blocks + bufferedCount) < 131072);
                    if (!flag)
                    {
                        var tmp2 = this.cipher.TransformFinalBlock(this.pendingData, 0, this.pendingCount);
                        this.decryptedData.P(tmp2);
                        this.pendingCount = 0;
                    }
                    else
                    {
                        byte[] decrypted = new byte[blocks];
                        this.cipher.TransformBlock(this.pendingData,(int)(0), blocks, decrypted, 0);
                        this.decryptedData.k(decrypted,(int)(blocks));
                        flag = blocks >= this.pendingCount;
                        if (!flag)
                        {
                            ArmorUtil.w(this.pendingData, blocks,this.pendingData, 0, this.pendingCount - blocks);
                            this.pendingCount -= blocks;
                        }
                        else
                        {
                            this.pendingCount = 0;
                        }
                    }
                }
                catch (Exception e)
                {
                    throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
                }
            }
        } while (!last && !(this.decryptedData.C() > 22));
        // With 22 or fewer bytes waiting nothing is released, since they may be the trailer.
        flag = this.decryptedData.C() <= 22;
        if (!flag)
        {
            // Example: with 130 plaintext bytes waiting, 108 go to inputBuffer and the digest and
            // 22 stay behind.
            ArmorUtil.w(this.decryptedData.m(), 0, this.inputBuffer, (int)(this.bufferedCount), (int)(this.decryptedData.C() - 22));
            this.bufferedCount += this.decryptedData.C() - 22;
            try
            {
                ArmorUtil.t(this.IntegrityHash, this.decryptedData.m(), (int)(this.decryptedData.C() - 22));
            }
            catch (CryptographicException ea)
            {
                throw new PgpException(ea, 130, ArmorUtil.GetErrorMessage(130));
            }
            this.decryptedData.LW(this.decryptedData.C() - 22);
        }
    }

    /// <summary>
    /// One streaming encryption step. On the first call the prefix is placed in front of the
    /// buffered plaintext. Only whole blocks are hashed, encrypted and written, and the remainder
    /// goes back to the start of inputBuffer for the next call or FinishCompression.
    /// </summary>
    protected internal override void CompressPendingBytes()
    {
        ByteBuffer2 combined = new ByteBuffer2();
        byte[] data = this.inputBuffer;
        int length = this.bufferedCount;
        if (this.prefix.C() > 0)
        {
            combined.k(this.prefix.m(), this.prefix.C());
            this.prefix.j();
            combined.k(this.inputBuffer, this.bufferedCount);
            data = combined.m();
            length = combined.C();
        }
        // Example with 16-byte blocks: an 18-byte prefix plus 50 buffered bytes gives 68, so 64
        // are encrypted and 4 stay buffered.
        int blocks = length / this.blockSize * this.blockSize;
        bool empty = blocks <= 0;
        byte[] output;
        if (!empty)
        {
            output = new byte[blocks];
            try
            {
                ArmorUtil.t(this.IntegrityHash, data, blocks);
                this.cipher.TransformBlock(data, 0, blocks, output, 0);
            }
            catch (Exception e)
            {
                throw new PgpException(e, 123, ArmorUtil.GetErrorMessage(123));
            }
            this.WritePacketData(output, blocks);
        }
        this.bufferedCount = length - blocks;
        ArmorUtil.w(data, blocks,this.inputBuffer, (int)(0), (int)(this.bufferedCount));
    }

    /// <summary>
    /// Final encryption step. The leftover partial block is hashed, then the MDC header and digest
    /// are appended, and TransformFinalBlock encrypts it all, so the written ciphertext ends with
    /// the trailer.
    /// </summary>
    protected internal override void FinishCompression()
    {
        ByteBuffer2 output = new ByteBuffer2();
        try
        {
            ByteBuffer2 remaining = new ByteBuffer2();
            if (this.bufferedCount > 0)
            {
                remaining.k(this.inputBuffer, this.bufferedCount);
                ArmorUtil.t(this.IntegrityHash,this.inputBuffer, this.bufferedCount);
            }
            byte[] mdcHeader = new byte[2];
            mdcHeader[0] = 0xd3;
            mdcHeader[1] = 20;
            ArmorUtil.h(this.IntegrityHash, mdcHeader, 2);
            remaining.k(mdcHeader, 2);
            ArmorUtil.C(this.IntegrityHash, remaining);
            var tmp = this.cipher.TransformFinalBlock(remaining.m(), 0, remaining.C());
            output.e(tmp);
        }
        catch (Exception e)
        {
            throw new PgpException(e, 123, ArmorUtil.GetErrorMessage(123));
        }
        this.WritePacketData(output.m(), output.C());
    }

    /// <summary>
    /// Streamed packets show "[Dynamic Data]", plus base.GetDeclaredLength() when reading from a
    /// source. Stored packets have their body formatted by ArmorUtil.L.
    /// </summary>
    public override string ToString()
    {
        base.ToString();
        body.L("\r\n\tVersion: ");
        body.f(ReadVersion());
        body.L("\r\n\tEncrypted Data: ");
        if ((HasInputSource() || GetReadPos()))
        {
            body.L("[Dynamic Data]");
            if (HasInputSource())
            {
                body.L(", len = ");
                body.f(base.GetDeclaredLength());
            }
        }
        else
        {
            ArmorUtil.L(GetDeclaredLength(),GetLength2(), body);
        }
        return (body.r());
    }
}

}
