/*
 * Extends an SMTP mailer so that a message can carry file attachments, which are stored in a list
 * until a send begins. On a send, DoAction claims the sender by setting state, and Connect has
 * EncodeAttachments copy the attachments into a MIME entity. The entity then becomes the outgoing
 * body, either inline or through a temporary file, and its headers are appended through
 * GetOtherHeaders. A finally block then deletes the temporary file and returns the sender to idle.
 * Transfer and status callbacks are forwarded to an optional event sink.
 */
using System;
using PgpPackets;

namespace PgpPackets {
internal class MimeMessageSender : SmtpMailer {
    
  private MailEventSink eventSink = null;
  private MimeEntity mimeEntity;           // The module which converts attachments to MIME.
  private int state = 0;                   // Action in progress, 0 when idle.
  private String mimeHeaders = "";         // MIME headers of the encoded message.
  private bool encoded = false;            // Bool indicating if the attachments have been encoded.
  private FileHandle tempFile = null;      // File handle for temporary file.
  private PacketList attachments;          // Array of attachments (pending).
  private int textEncoding;                // Encoding for message text (if specified).
  private bool overrideFilename = false;   // Bool indicating if the file should keep its filename.

  public MimeMessageSender(Object obj, Object agent) : base(obj, agent) {
    // The sink is set only when the first constructor argument is a MailEventSink; otherwise every
    // forwarding override at the end of the class does nothing.
    if (obj is MailEventSink) eventSink = (MailEventSink)obj;
    MK_init();
  }

  private void MK_init() {
    state            = 0;
    mimeHeaders      = "";
    encoded          = false;
    tempFile         = null;
    attachments      = new PacketList();
    textEncoding     = 1;
    overrideFilename = false;

    mimeEntity = new MimeEntity(null, aaa);
    mimeEntity.W(1000);
    // The body part added here sits at index 0 and holds the message text, which SetBodyText and
    // GetBodyText address by that index; if adding it throws, the exception is swallowed.
    try
    {
      mimeEntity.pV().Add(new MimeBodyPart());
    }
    catch(PgpException) { }
  }

  public override void Reset()
  {
    MK_init();
  }

  public override void DisposeResources(bool d)
  {
    if (mimeEntity != null) mimeEntity.Dispose();
    base.DisposeResources(d);
  }

  /// <summary>
  /// Works as both getter and setter: when e.G() is false the current value is returned as a
  /// string, otherwise the value is stored and "" is returned; unrecognised names go to the base
  /// class.
  /// </summary>
  protected internal override String GetSetting(IPropertyReader e) {
    int index;

    if (e.e("MessageTextEncoding")) {
      if (!e.G())
        return textEncoding.ToString();
      else
        textEncoding = e.h ();
    }
    
    else if (e.e("OverrideFilename")) {
      // OverrideFilename is backed by the overrideFilename field through SendSend and
      // SetBase64Enabled.
      if (!e.G())
        return SendSend().ToString();
      else
        SetBase64Enabled(e.f());
    }

    else if (e.e("AttachmentType")) {
      index = e.e();
      if (!e.G())
        return ((MailAttachment)attachments.W(index)).A();
      else
        ((MailAttachment)attachments.W(index)).D(e.n());
    }

    else if (e.e("AttachmentEncoding")) {
      index = e.e();
      if (!e.G())
        return "" + ((MailAttachment)attachments.W(index)).W();
      else
        ((MailAttachment)attachments.W(index)).CX(e.h());
    }

    else return base.GetSetting(e);

    return "";
  }

  public void AddAttachment(String val)
  {
    // Refused while encoded is true, that is from encoding until the end of the current send.
    if (encoded) throw new PgpException(166, "Busy performing current action.");
    AppendAttachment(new MailAttachment(val));
  }

  public override void SendMessage() { DoAction(1); }
  public override void CancelSend () { DoAction(0); }

  public override bool IsIdle() { return state == 0; }
  public override int GetState() { return state; }

  protected internal override void ClearFields() {
    if (attachments != null) attachments.Clear();
    base.ClearFields();
  }

  protected internal virtual bool UseTempFileByDefault()
  {
    return true;
  }

  // Pre-encodes all attachments stored in the attachments array.
  protected internal void Connect()
  {
    // Encoding runs at most once per send, because encoded is cleared only in DoAction's finally
    // block.
    if (!encoded) EncodeAttachments(UseTempFileByDefault());
  }

  private void EncodeAttachments(bool d)
  {
    PacketList array;
    int i;

    if (encoded) throw new PgpException(166, "Busy performing current action.");

    mimeEntity.RF(1);
    array = mimeEntity.pV();

    // Attachments are appended after the text part at index 0; when overrideFilename is set, each
    // one is first passed its own s() value through CP.
    for (i = 0; i < SendSaml(); i++) {
      MailAttachment att = (MailAttachment)attachments.W(i);
      if (overrideFilename) att.CP(att.s());
      array.Add(att);
    }

    // With no attachments, the MIME headers are cleared, the plain text goes straight to the base
    // sender, and VO receives an empty string.
    if (SendSaml() <= 0)
    {
      mimeHeaders = "";
      base.SetBodyText(GetBodyText());
      VO("");
    }
    else
    {
      // With a temporary file, the entity output goes to that file, whose name is passed to VO,
      // and the body keeps only the preamble; otherwise the encoded content follows the preamble
      // in the body itself.
      if (d)
      {
        tempFile = FileHandle.F("ipw", "tmp");
        mimeEntity.P(StringUtil.DQ(tempFile.A()));
        mimeEntity.Rn(3);
        mimeHeaders = mimeEntity.pk();
        base.SetBodyText("\r\nThis is a message encoded in MIME format.\r\n\r\n");
        VO(tempFile.A());
      }
      else
      {
        mimeEntity.n();
        mimeHeaders = mimeEntity.pk();
        base.SetBodyText("\r\nThis is a message encoded in MIME format.\r\n\r\n" + StringUtil.b(mimeEntity.pT(), MimeEncoding.v()));
      }
    }
    // Set even when there are no attachments, so AddAttachment and SetBodyText throw until the
    // send finishes.
    encoded = true;
  }

  private void DoAction(int d)
  {
    // A d of 0 cancels through MS without taking the lock.
    if (d == 0) MS();

    else if (d == 1)
    {
      // Checking and setting state under the lock on aaa lets only one send start; a second
      // concurrent call throws error 166.
      lock(aaa)
      {
        if (state != 0) throw new PgpException(166, "Busy performing current action.");
        PrepareTransfer();
        state = d;
      }

      try {
        Connect();
        RunAction(3);
      }
      finally
      {
        // Runs whether or not the send throws; a failed temp-file delete is reported through IO
        // instead of thrown, so state still returns to 0.
        encoded = false;
        if (tempFile != null)
        {
          try
          {
            tempFile.j();
          }
          catch (System.Exception)
          {
            IO(new PgpException(304, "Could not delete temporary file \"" + tempFile.L() + "\"."));
          }
          tempFile = null;
        }
        lock(aaa)
        {
          state = 0;
        }
      }
    }
  }

  public override String GetOtherHeaders()
  {
    // mimeHeaders is empty unless attachments were encoded, so a plain message keeps only the base
    // headers.
    return base.GetOtherHeaders() + mimeHeaders;
  }

  // Returns the index'th attachment.
  public MailAttachment GetAttachment(int index)
  {
    EnsureAttachment(index);
    return (MailAttachment)attachments.b(index);
  }

  // Checks that the attachment list has an attachment for a given index.
  internal void EnsureAttachment(int index)
  {
    // Valid indexes run from 0 to r()-1; with two entries, index 2 throws 202. A null slot is
    // filled with an empty attachment so the caller never receives null.
    if (index < 0 || index >= attachments.r())
      throw new PgpException(202, "Invalid FileAttachmentIndex.");

    if (attachments.b(index) == null)
      attachments.Y(new MailAttachment(), index);
  }

  public PacketList ClearMessage() { return attachments; }

  public int SendSaml() { return attachments.r(); }
  
  public bool SendSend() { return overrideFilename; }
  public void SetBase64Enabled(bool e) { overrideFilename = e; }
  
  public void AppendAttachment(MailAttachment e) { attachments.Add(e); }

  public override String GetBodyText()
  {
    // Reads the text from part 0 and returns "" if that throws.
    try {
      return StringUtil.b(mimeEntity.Ry(0), MimeEncoding.v());
    }
    catch (PgpException) { return ""; }
  }

  public override void SetBodyText(String e)
  {
    if (encoded) throw new PgpException(166, "Busy performing current action.");
    
    // For ISO-2022-JP the transfer encoding is forced to 0 and textEncoding is ignored; otherwise
    // the charset is added only when non-empty.
    if (StringUtil.G("ISO-2022-JP", MimeEncoding.v()))
    {
      mimeEntity.L(0, 0);
      mimeEntity.f(0, "charset=\"" + MimeEncoding.v() + "\"");
    }
    else
    {
      if (!(MimeEncoding.v().Length <= 0)) mimeEntity.f(0, "charset=\"" + MimeEncoding.v() + "\"");
      mimeEntity.L(0, textEncoding);
    }
    
    mimeEntity.y(0, "text/plain");
    // A null text becomes ClientConstants.zh.
    mimeEntity.x(0, e == null ? ClientConstants.zh : MimeEncoding.e(e));
  }
  
  public override void OnConnectionStatus(String c, int s, String tt, String m) {if(eventSink != null) eventSink.FireConnectionStatus(c, s, tt);}

  public override void OnTrace(int ps, String l) {if(eventSink != null) eventSink.FirePITrail(ps, l);}

  public override void OnStartTransfer(int acv) {if(eventSink != null) eventSink.FireStartTransfer(acv);}

	public override void OnTransfer(int acz, long bx, byte[] b) {
    // The bytes are stored even when there is no sink.
    receivedBytes = b;
    if(eventSink != null) eventSink.FireTransfer(acz, bx, afc[acz].IY(bx));
  }

  public override void OnEndTransfer(int acv) {if(eventSink != null) eventSink.FireEndTransfer(acv);}

  public override void FireError(int acw, String b) {if(eventSink != null) eventSink.FireError(acw, b);}

}

/// <summary>
/// A body part that the constructors fill only from non-empty arguments, ending in every case with
/// n("attachment").
/// </summary>
internal sealed class MailAttachment : MimeBodyPart {
  public MailAttachment() : this("", "", null, "") { }

  public MailAttachment(String e) : this(e, "", null, "") {}

  /// <summary>
  /// The first argument goes to the filename parameter and the second to the type parameter.
  /// </summary>
  public MailAttachment(String e, String p) : this(p, e, null, "") {}

  public MailAttachment(String e, ContentStream p) : this("", e, p, "") {}

  public MailAttachment(String e, ContentStream p, String q) : this("", e, p, q) {}

  public MailAttachment(String type, String filename, ContentStream contentstream, String charset)
  {
    if (charset.Length > 0)
    {
      this.CC(charset);
    }
    if (type.Length > 0)
    {
      SetFileName(type);
    }
    if (filename.Length > 0)
    {
      SetContentName(filename);
    }
    if (contentstream != null)
    {
      SetHeader(contentstream);
    }
    n("attachment");
  }

  public string GetDisplayName()
  {
    return base.x();
  }

  public ContentStream GetHeader()
  {
    return fh();
  }

  public override void SetContentName(String e)
  {
    base.SetContentName(e);
    // When a content stream is attached, the new name is also passed to CP.
    if (GetHeader() != null)
    {
      this.CP(e);
    }
  }

  public void SetFileName(String e)
  {
    this.CI(e);
  }

  public void SetHeader(ContentStream e)
  {
    // CP receives s() only when a non-null stream replaces the current one.
    if (e != null)
      this.CP(this.s());
    this.Cl(e);
  }

  public override Object Clone()
  {
    // MemberwiseClone makes a shallow copy, so the clone and the original share referenced objects
    // such as the content stream.
    return MemberwiseClone();
  }
}

}
