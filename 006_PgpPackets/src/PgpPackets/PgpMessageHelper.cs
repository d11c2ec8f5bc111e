/*
 * Static helpers that pass MIME messages and their parts through a shared PgpProcessor.
 * DetectMessageType sorts bytes into plain (0), PGP content to decode (1) or detached signature
 * (2). WriteMimeMessage then decodes or verifies each part and rebuilds the message, and
 * WriteMessage encodes by mode. Before feeding bytes, each helper clears the processor's file
 * paths or streams, and after decoding the comment header is read back from
 * processor.GetMessageHeaders(). Signature attachments are paired with data parts by name.
 */
using nsoftware.MeltaBex;

namespace PgpPackets
{
/// <summary>
/// Contains functions for encoding, decrypting and verifying messages.
/// </summary>
internal sealed class PgpMessageHelper
{
    /// <summary>
    /// Verifies a detached signature against each part whose name matches signatureName with its
    /// last four characters removed; the first part that verifies ends the search. If parts match
    /// but none verifies, error 137 is thrown; if no part matches, the method returns quietly. The
    /// signature data is given to the processor before the loop and set back to empty afterwards.
    /// </summary>
    private static void VerifyAttachmentSignature(MimeEntity message, PgpProcessor processor, byte[] signature, ByteBuffer2 signatureName)
    {
        bool found = false;
        ByteBuffer2 buffer = new ByteBuffer2();
        ArmorUtil.L(signature, signature.Length, buffer);
        processor.AppendDetachedSignatureData(buffer.r());
        buffer.X(signatureName.m(), signatureName.C());
        buffer.LY(signatureName.C() - 4);
        int index = 0;
        while (index < message.pf())
        {
            bool notMatched = !buffer.D(message.RG(index).b());
            if (!notMatched)
            {
                found = true;
                try
                {
                    // Clearing the stream and zip inputs leaves the part's bytes as the
                    // processor's only input.
                    processor.SetInputStream(null);
                    processor.SetPgpZipInputPath(null);
                    processor.SetInputMessageBytes(message.RG(index).D());
                    processor.VerifyDetachedSignature();
                }
                catch (PgpException)
                {
                    // A failed verification moves on to the next matching part instead of failing
                    // at once.
                    index++;
                    continue;
                }
                return;
            }
            index++;
        }
        processor.AppendDetachedSignatureData("");
        if (found)
        {
            throw new PgpException(137, "Cannot find a valid signature of attachment \"" + signatureName.r() + "\".");
        }
    }

    /// <summary>
    /// Uses the part's b() value, and falls back to s() only when b() gives nothing.
    /// </summary>
    private static void GetAttachmentName(MimeEntity message, int index, ByteBuffer2 name)
    {
        name.W(message.RG(index).b());
        if (!(name.C() > 0))
        {
            name.L(message.RG(index).s());
        }
    }

    /// <summary>
    /// Returns true as soon as any part is detected as type 1 or 2; the name buffer is reset for
    /// each part.
    /// </summary>
    public static bool HasValidSignature(MimeEntity message)
    {
        ByteBuffer2 name = new ByteBuffer2();
        int index = 0;
        while (index < message.pf())
        {
            name.j();
            GetAttachmentName(message,(int)(index), name);
            byte[] data = message.RG(index).D();
            bool plain = DetectMessageType(data, name) <= 0;
            if (!plain) return (true);
            index++;
        }
        return (false);
    }

    /// <summary>
    /// Drops any text before the first "-----BEGIN PGP MESSAGE-----". Only a marker found after the
    /// first position causes a trim.
    /// </summary>
    public static void TrimToArmor(byte[] data, ByteBuffer2 output)
    {
        output.e(data);
        int start = output.Lc("-----BEGIN PGP MESSAGE-----");
        if (start > 0)
        {
            output.LW(start);
        }
    }

    /// <summary>
    /// Linear search of the processor's headers; returns the first match's value, or an empty
    /// string when none matches.
    /// </summary>
    private static string FindHeaderValue(PgpProcessor processor, string headerName)
    {
        int count = processor.GetMessageHeaders().r();
        ByteBuffer2 name = new ByteBuffer2();
        name.W(headerName);
        int index = 0;
        while (index < count)
        {
            HeaderEntry header = (HeaderEntry) (processor.GetMessageHeaders().W(index));
            bool notMatched = !name.D(header.v());
            if (!notMatched) return (header.s());
            index++;
        }
        return ("");
    }

    /// <summary>
    /// When message.pr() is empty, the first part is decoded and returned directly, with no MIME
    /// wrapping. Otherwise every part is classified, then decoded, verified or copied into a new
    /// MimeEntity, which is written after a MIME preamble.
    /// </summary>
    public static void WriteMimeMessage(MimeEntity message, PgpProcessor processor, bool processAttachments, string header, ByteBuffer2 comment, ByteBuffer2 output)
    {
        int count = message.pf();
        processor.SetPgpZipInputPath(null);
        processor.SetOutputFilePath(null);
        processor.SetInputStream(null);
        processor.SetOutputStream(null);
        MimeEntity result = new MimeEntity(null, message.aaa);
        result.RS(message.pk());
        result.j(message.pr());
        int index = 0;
        while (index < count)
        {
            ByteBuffer2 partName = new ByteBuffer2();
            byte[] data = null;
            int encoding = message.RG(index).W();
            partName.W(message.RG(index).i());
            data = message.RG(index).D();
            bool flag = message.pr().Length > 0;
            if (!flag)
            {
                ByteBuffer2 armored = new ByteBuffer2();
                int length = 0;
                // Handles nested messages: decoding repeats while the decoded output contains an
                // armored message starting after its first byte, and each round decodes only from
                // that marker on.
                do
                {
                    TrimToArmor(data, armored);
                    processor.SetInputMessageBytes(armored.m());
                    processor.DecodeEncryptedMessage();
                    data = processor.GetOutputMessageBytes();
                    length = data.Length;
                    TrimToArmor(data, armored);
                } while (armored.C() != length);
                output.e(data);
                comment.W(FindHeaderValue(processor, "comment"));
                return;
            }
            // Part 0 is the body and later parts are attachments. Attachments are decoded or
            // verified only when processAttachments is true; otherwise they are treated as type 0
            // and copied.
            bool isAttachment = index > 0;
            ByteBuffer2 name = new ByteBuffer2();
            GetAttachmentName(message, index, name);
            int type = DetectMessageType(data, name);
            flag = !isAttachment ? true : processAttachments;
            if (!flag)
            {
                type = 0;
            }
            // Signature parts are verified and left out of the rebuilt message.
            if (type == 2)
            {
                VerifyAttachmentSignature(message, processor, data, name);
            }
            else
            {
                if (type == 1)
                {
                    ByteBuffer2 armored = new ByteBuffer2();
                    armored.e(data);
                    int length = 0;
                    do
                    {
                        processor.SetInputMessageBytes(armored.m());
                        processor.DecodeEncryptedMessage();
                        data = processor.GetOutputMessageBytes();
                        length = data.Length;
                        TrimToArmor(data, armored);
                    } while (armored.C() != length);
                    flag = isAttachment;
                    if (!flag)
                    {
                        // Only the body's comment header is passed back to the caller.
                        comment.W(FindHeaderValue(processor, "comment"));
                    }
                }
                // Type 0 parts are reused as they are. Decoded parts become new MimeBodyPart
                // objects holding the decoded data and the original encoding.
                result.pV().Add(type == 0 ? message.RG(index) : new MimeBodyPart(partName.r(), encoding, data));
                // A decoded attachment loses a ".pgp" or ".gpg" ending from both of its names, so
                // "report.pdf.gpg" becomes "report.pdf".
                flag = ((type == 1) && isAttachment);
                if (flag)
                {
                    int last = result.pf() - 1;
                    name.W(result.Rl(last));
                    flag = !name.q(".pgp") && !name.q(".gpg");
                    if (!flag)
                    {
                        name.LY(name.C() - 4);
                    }
                    result.RG(last).CP(name.r());
                    name.W(result.Re(last));
                    flag = !name.q(".pgp") && !name.q(".gpg");
                    if (!flag)
                    {
                        name.LY(name.C() - 4);
                    }
                    result.RG(last).Vk(name.r());
                    result.RG(last).fY();
                }
            }
            index++;
        }
        result.n();
        // The rebuilt entity follows the usual MIME preamble text.
        output.W("\r\n");
        output.L("This is a message encoded in MIME format.");
        output.L("\r\n");
        output.L("\r\n");
        output.P(result.pT());
    }

    /// <summary>
    /// Encodes with armored output: mode 1 calls EncodeMessage, mode 0 calls
    /// EncodeDetachedSignature with clearSigned applied, and mode 2 calls EncodeSignedMessage. Any
    /// other mode calls no encoder. The result is then copied into output and the processor's
    /// output bytes are set to null.
    /// </summary>
    public static void WriteMessage(PgpProcessor processor, int mode, bool clearSigned, ByteBuffer2 output)
    {
        processor.SetArmorOutput(true);
        processor.SetOutputFilePath(null);
        processor.SetOutputStream(null);
        if ((mode == 1))
        {
            processor.EncodeMessage();
        }
        else
        {
            if ((mode == 0))
            {
                processor.SetIsClearSigned(clearSigned);
                processor.SetIsDetachedSignature(false);
                processor.EncodeDetachedSignature();
            }
            else
            {
                if ((mode == 2))
                {
                    processor.EncodeSignedMessage();
                }
            }
        }
        output.e(processor.GetOutputMessageBytes());
        processor.SetOutputMessageBytes(null);
    }

    /// <summary>
    /// Checks armor markers first and then the first packet byte. An armored message appearing
    /// before its end marker, or a signed-message marker, gives 1. An armored signature gives 2 for
    /// a ".sig" name and 1 otherwise. For binary data, packet tag 2 with a ".sig" name gives 2, and
    /// tag 9, 18, 1 or 3 with a ".pgp" or "gpg" ending gives 1. Everything else is 0.
    /// </summary>
    public static int DetectMessageType(byte[] data, ByteBuffer2 name)
    {
        ByteBuffer2 text = new ByteBuffer2();
        text.W(StringUtil.DS(data));
        text.q();
        int packetTag;
        bool flag = text.Lc("-----BEGIN PGP MESSAGE-----") >= text.Lc("-----END PGP MESSAGE-----") && !text.i("-----BEGIN PGP SIGNED MESSAGE-----");
        if (!flag)
        {
            return (1);
        }
        else
        {
            flag = text.Lc("-----BEGIN PGP SIGNATURE-----") >= text.Lc("-----END PGP SIGNATURE-----");
            if (!flag)
            {
                flag = !name.q(".sig");
                if (!flag) return (2);
                else return (1);
            }
            else
            {
                // Empty data goes straight to 0, as does data whose first byte makes ArmorUtil.EC
                // return true.
                flag = data.Length == 0 || ArmorUtil.EC(data[0]);
                if (!flag)
                {
                    packetTag = ArmorUtil.GetPacketTagLength(data[0]);
                    flag = packetTag != 2 || !name.q(".sig");
                    if (!flag) return (2);
                    bool notPgp = true;
                    // Tags 1, 3, 9 and 18 are the OpenPGP session-key and encrypted-data packets.
                    if (packetTag == 9 || packetTag == 18 || packetTag == 1 || packetTag == 3)
                    {
                        notPgp = !name.q(".pgp") && !name.q("gpg");
                    }
                    flag = notPgp;
                    if (!flag) return (1);
                }
                return (0);
            }
        }
    }

    /// <summary>
    /// Adds comment and charset headers when they are not empty.
    /// </summary>
    public static void AddHeaders(PgpProcessor processor, string comment, string charset)
    {
        HeaderEntry commentHeader, charsetHeader;
        bool empty = comment.Length <= 0;
        if (!empty)
        {
            // These headers go into the same list that FindHeaderValue searches.
            commentHeader = new HeaderEntry("Comment", comment);
            processor.GetMessageHeaders().Add(commentHeader);
        }
        empty = charset.Length <= 0;
        if (!empty)
        {
            charsetHeader = new HeaderEntry("Charset", (charset.Length > 0) ? charset : "UTF-8");
            processor.GetMessageHeaders().Add(charsetHeader);
        }
    }
}

}
