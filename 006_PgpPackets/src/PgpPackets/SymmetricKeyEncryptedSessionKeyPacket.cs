/*
 * Represents the OpenPGP tag 3 packet: a symmetric algorithm id, a string-to-key specifier and an
 * optional encrypted session key, with only version 4 accepted. Decrypt derives a key from a
 * passphrase through the specifier, then decrypts the encrypted key with CFB and a zero IV when
 * one is present. Parsing happens in OnComplete, and the accessors call Complete() before
 * answering.
 */
using System;
using nsoftware.MeltaBex;

namespace PgpPackets
{

/// <summary>
/// A class represents Symmetric Key Encrypted Session Key Packet.
/// </summary>
internal sealed class SymmetricKeyEncryptedSessionKeyPacket : PgpPacketBase
{
    private int version;

    private S2KSpecifier stringToKey = new S2KSpecifier();

    /// <summary>
    /// Symmetric algorithm id, written as one byte; its default is 3.
    /// </summary>
    private byte algorithm;

    private ByteBuffer2 encryptedKey = new ByteBuffer2();

    public SymmetricKeyEncryptedSessionKeyPacket()
    {
        this.SetTag((int)(3));
        this.version = 0x04;
        this.algorithm = 3;
    }

    /// <summary>
    /// Returns the packet version, not a flag.
    /// </summary>
    public new int IsNewFormat()
    {
        this.Complete();
        return (this.version);
    }

    /// <summary>
    /// Returns the algorithm id without calling Complete().
    /// </summary>
    public new byte IsSubpacket()
    {
        return (this.algorithm);
    }

    /// <summary>
    /// StartBody() runs only when the value actually changes.
    /// </summary>
    public void SetAlgorithm(byte value)
    {
        if ((this.algorithm != value))
        {
            this.algorithm = value;
            this.StartBody();
        }
    }

    public new S2KSpecifier GetStringToKey()
    {
        this.Complete();
        return (this.stringToKey);
    }

    public byte[] GetEncryptedKey()
    {
        this.Complete();
        return (this.encryptedKey.m());
    }

    /// <summary>
    /// Returns the length of the encrypted session key.
    /// </summary>
    public new int GetTag()
    {
        this.Complete();
        return (this.encryptedKey.C());
    }

    /// <summary>
    /// Derives a key of the algorithm's key size into key. When an encrypted session key is
    /// present, it is decrypted with that derived key and the result goes into key. Any failure
    /// becomes error 130.
    /// </summary>
    public void Decrypt(string passphrase, ByteBuffer2 key)
    {
        try
        {
            this.GetStringToKey().DeriveKey(key, passphrase, ArmorUtil.GetSymmetricKeySize(this.algorithm));
            // With no encrypted key, the derived key itself serves as the session key, as OpenPGP
            // allows.
            if ((!((this.GetEncryptedKey() == null) || (this.GetTag() <= 0))))
            {
                System.Security.Cryptography.SymmetricAlgorithm symmetric = ArmorUtil.K((int)(this.algorithm));
                ArmorUtil.n(symmetric,System.Security.Cryptography.CipherMode.CFB);
                ArmorUtil.q(symmetric,System.Security.Cryptography.PaddingMode.None);
                System.Security.Cryptography.ICryptoTransform decryptor = symmetric.CreateDecryptor(key.m(), (new byte[ArmorUtil.A(symmetric) / 8]));
                key.e(decryptor.TransformFinalBlock(this.GetEncryptedKey(), (int)(0), (int)(this.GetTag())));
            }
        }
        catch (Exception e)
        {
            throw new PgpException(e, 130, ArmorUtil.GetErrorMessage(130));
        }
    }

    protected internal override void WriteBody(ByteBuffer2 output)
    {
        // Writes version, algorithm, S2K and encrypted key in the same order that OnComplete reads
        // them.
        WriteNumber(output, this.version, 1);
        WriteNumber(output, ((int) (this.algorithm)) & 0xff, 1);
        WriteTo(output, this.stringToKey);
        if (!(this.encryptedKey.C() < 0))
        {
            output.k(this.encryptedKey.m(), this.encryptedKey.C());
        }
    }

    protected internal override void OnComplete()
    {
        this.version = this.ReadBytes(1);
        this.algorithm = (byte)this.ReadBytes(1);
        ReadInto(this.stringToKey);
        this.encryptedKey.j();
        this.CopyBody(this.encryptedKey, -1);
        // The version is checked only after the whole body has been read.
        if (!((int) (this.version) == 0x04))
        {
            ByteBuffer2 message = new ByteBuffer2();
            message.W("Do not support version ");
            message.f(this.version);
            message.L(" symmetric key encrypted session key packet.");
            throw new PgpException(108, message.r());
        }
    }

    public override string ToString()
    {
        base.ToString();
        this.body.L("\r\n\tVersion: ");
        this.body.f(this.IsNewFormat());
        this.body.L("\r\n\tSymmetric Algorithm: ");
        this.body.L(ArmorUtil.GetSymmetricAlgorithmName(this.IsSubpacket()));
        this.body.L("\r\n\tS2K: ");
        this.body.L(this.stringToKey.ToString());
        this.body.L("\r\n\tEncrypted Session Key: ");
        ArmorUtil.L(GetEncryptedKey(), GetTag(), this.body);
        return (this.body.r());
    }
}

}
