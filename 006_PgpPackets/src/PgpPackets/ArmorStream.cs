/*
 * Reads and writes PGP ASCII armor in two ways: all at once on in-memory buffers through
 * ParseArmor and WriteArmor, and incrementally on streams through ReadArmor/ReadBytes and
 * StartWriting/WriteBytes/FinishWriting. Parsing is a line-driven state machine in ProcessLine.
 * Its state moves from waiting for BEGIN, through headers, clear-signed text or armored data, and
 * the '=' checksum line, to END, while armorType records which block title was matched. The
 * streaming methods share buffer, lineBuffer, swap, the position counters and a running crc.
 * Writing needs StartWriting first, to emit the BEGIN line and headers, and FinishWriting last, to
 * emit the checksum and END line. Type 99 marks input or output that is passed through without
 * armor.
 */
namespace PgpPackets{
using System;
  
  internal sealed partial class ArmorStream : KeyBase, IArmorReader, IArmorWriter
  {
    /// <summary>
    /// Values 0 to 6 select a title in GetArmorTitle, where 3 and 4 are the two PART forms; 99
    /// means the data is not armored and reads and writes pass straight through.
    /// </summary>
    private int armorType;  // the type of the block
    /// <summary>
    /// 0 waits for the BEGIN line, 1 reads headers, 2 reads clear-signed text, 3 reads armored
    /// data, 4 follows the '=' checksum line, and 5 means the END line was matched; the writer
    /// reuses 2, 3 and 5 for the same phases.
    /// </summary>
    private int state;  // what stage the decoding is in
    /// <summary>
    /// Reset sets it to 64; WriteHeader and FlushBuffer wrap their output at this width.
    /// </summary>
    private int lineLength;  // the line length
    /// <summary>
    /// Cleared by the first clear-signed text line; ProcessLine uses it to skip the separator
    /// before that line and, at END, to tell that the block carried signed text.
    /// </summary>
    private bool firstLine;  // is this the first line?
    private bool wrapLines; // use soft line break
    
    private int readPos; // read position in buffered data
    private int bufferedCount; // count of buffered bytes
    private int linePos; // input position in the line buffer
    private int lineCount; // count of bytes in the line buffer
    /// <summary>
    /// ReadArmor and StartWriting seed this checksum. FillBuffer extends it over each data fill and
    /// FlushBuffer over each data flush, so it spans every chunk of one pass.
    /// </summary>
    private int crc; // CRC state
    
    private ContentStream input; // input stream
    private ContentStream output; // output stream
    private IProgressListener progressListener;
    
    /// <summary>
    /// Names and values live in two lists matched by index, so the header at index i is the pair
    /// GetHeaderName(i) and GetHeaderValue(i).
    /// </summary>
    private HeaderList headerNames = new HeaderList();
    private HeaderList headerValues = new HeaderList();
    private ByteBuffer2 binaryData = new ByteBuffer2();
    /// <summary>
    /// Values of all 'Hash' headers of a clear-signed block, joined with commas; only WriteHeader's
    /// hash-only mode emits them.
    /// </summary>
    private ByteBuffer2 hashLines = new ByteBuffer2();
    /// <summary>
    /// Clear-signed text as gathered by ParseArmor, with lines joined by CrLf and no separator
    /// before the first.
    /// </summary>
    private ByteBuffer2 textLines = new ByteBuffer2();
    /// <summary>
    /// Holds decoded bytes waiting to be read, or raw bytes waiting to be encoded when writing; its
    /// size is the cap that every fill and flush check compares against.
    /// </summary>
    private byte[] buffer = new byte[1572864];
    /// <summary>
    /// Overflow store. On reads it holds decoded bytes that did not fit in buffer. On writes it
    /// holds either a partial text line between Multi flushes or encoded output shorter than one
    /// line.
    /// </summary>
    private ByteBuffer2 swap = new ByteBuffer2();
    
    /// <summary>
    /// Read-ahead of raw armored input for ReadLine and, when writing with Multi, the staging area
    /// for clear text; both uses share lineCount.
    /// </summary>
    private byte[] lineBuffer = new byte[1572864];
    /// <summary>
    /// After Reset, a 'Version' header is added with the value from ArmorUtil.y() unless
    /// StringUtil.Dz returns true for it; the stream fields and the listener are nulled here
    /// because Reset leaves them untouched.
    /// </summary>
    public ArmorStream() {
      Reset();
      String Version = ArmorUtil.y();
      if (!StringUtil.Dz(Version)) {
        headerNames.o("Version");
        headerValues.o(Version);
      }
      readPos = 0;
      bufferedCount = 0;
      this.linePos = 0;
      this.lineCount = 0;
      crc = 0;
      input = null;
      output = null;
      progressListener = null;
    }
    
    public int GetHeaderCount() {
      return headerNames.f();
    }
    
    /// <summary>
    /// Removes the entry at i from both lists so names and values stay paired.
    /// </summary>
    public void RemoveHeader(int i) {
      headerNames.b(i);
      headerValues.b(i);
    }
    
    public String GetHeaderName(int i) {
      return headerNames.t(i);
    }
    
    public void SetHeaderName(int i, String s) {
      headerNames.h(i, s);
    }
    
    public String GetHeaderValue(int i) {
      return headerValues.t(i);
    }
    
    public void SetHeaderValue(int i, String s) {
      headerValues.h(i, s);
    }
    
    public int GetArmorType() {
      return armorType;
    }
    
    public void SetArmorType(int i) {
      armorType = i;
    }
    
    public void SetWrapLines(bool b) {
      wrapLines = b;
    }
    
    public String GetTextLines() {
      return textLines.r();
    }
    
    public void SetTextLines(String s) {
      textLines.W(s);
    }
    
    public String GetHashLines() {
      return hashLines.r();
    }
    
    public void SetHashLines(String s) {
      hashLines.W(s);
    }
    
    public byte[] GetBinaryData() {
      return binaryData.m();
    }
    
    public int GetBinaryLength() {
      return binaryData.C();
    }
    
    public void SetBinaryData(byte[] b, int i) {
      binaryData.X(b, i);
    }
    
    public int GetMarkCount() { return 0; }
    
    /// <summary>
    /// Parses a complete armored block held in buff by splitting it at each '\n' and feeding every
    /// line to ProcessLine; the state after each line decides where that line's output is kept.
    /// Text lines go to textLines, data lines go to binaryData, and the checksum line is checked
    /// against the CRC of binaryData as soon as it arrives. With headersOnly, a parse that never
    /// found a BEGIN line is accepted and the consumed prefix is dropped from buff.
    /// </summary>
    public void ParseArmor(ByteBuffer2 buff, bool headersOnly) {
      // An empty input is rejected with error 101 before any state is reset.
      if (!(buff.C() > 0)) {
        throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
      }
      Reset();
      ByteBuffer2 Line = new ByteBuffer2();
      ByteBuffer2 Decoded = new ByteBuffer2();
      int NLIdx = 0;
      int StartIdx = 0;
      String Text = buff.r();
      // Each pass takes the text from the previous newline up to the next one; with no newline
      // left the end index becomes buff.C(). The increment after the switch steps past the
      // newline, so the loop ends once that index passes buff.C() or END is reached.
      do {
        StartIdx = NLIdx;
        NLIdx = Text.IndexOf("\n", StartIdx);
        NLIdx = NLIdx < 0 ? buff.C() : NLIdx;
        Line.W(StringUtil.q(Text, StartIdx, NLIdx));
        ArmorUtil.Ei(Line);
        Decoded.j();
        ProcessLine(Line, Decoded); // decode the line and insert the data
        switch (state) {
          case 2: // text lines
            textLines.k(Decoded.m(), Decoded.C()); // store as text
            break;
          case 3: // data line
            binaryData.k(Decoded.m(), Decoded.C()); // keep the whole mess
            break;
          // State 4 is set by the line that starts with '=', so the comparison runs as soon as
          // that line arrives. binaryData.e() is applied first and the CRC is computed over its
          // result; a mismatch raises 103.
          case 4: // CRC line
            ByteBuffer2 K = new ByteBuffer2();
            binaryData.e();
            ComputeCrc(binaryData, K);
            {
              bool ret = K.R(Decoded.r());
              if (!ret) {
                throw new PgpException(103, ArmorUtil.GetErrorMessage(103));
              }
            }
            break;
        }
        NLIdx++;
      } while (NLIdx <= buff.C() && state != 5);
      // Reaching END is required; the one exception is headersOnly input in which no BEGIN line
      // was found at all.
      if (!(state == 5 || headersOnly && state == 0)) {
        throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
      }
      if (headersOnly) {
        buff.LW(NLIdx); // remove the parsed part from the buffer
      }
    }
    
    /// <summary>
    /// Builds a whole armored block in buff from the stored fields. For type 6 the clear text comes
    /// first, under a BEGIN line that carries only the Hash header, with each line dash-escaped by
    /// EscapeLine; the block then continues as a SIGNATURE with the normal headers. binaryData is
    /// appended as stored, followed by '=' plus the checksum from ComputeCrc and the matching END
    /// line.
    /// </summary>
    public void WriteArmor(ByteBuffer2 buff) {
      ByteBuffer2 TempBuff = new ByteBuffer2();
      int f = armorType;
	  int InpLen; 
	  ByteBuffer2 Line;
      if (f == 6) {
        // we're encoding the text first in a buffer, so we can create the hash
        WriteHeader(f, buff, true);
        InpLen = 0;
        int Start = 0;
        // Splits textLines at each '\n' the same way ParseArmor splits its input; a final piece
        // without a newline is still written as a line.
        do {
          Start = InpLen;
          InpLen = textLines.W("\n", Start);
          InpLen = (InpLen < 0) ? textLines.C() : InpLen;
          Line = new ByteBuffer2();
          Line.S(textLines.Lk(Start), InpLen - Start);
          EscapeLine(Line);
          buff.L(Line.r());
          InpLen++;
        } while (InpLen <= textLines.C());
        // The signature that follows the text carries its own BEGIN and END lines under type 5, so
        // the END line below names SIGNATURE as well.
        f = 5; // set it to "SIGNATURE"
      }
      WriteHeader(f, buff, false);
      buff.R(binaryData.m(), binaryData.C());
      // A line break is added only when the output did not already end in '\n', so the '='
      // checksum always starts a new line.
      if ('\n' != buff.Lv(buff.C() - 1)) {
        buff.L(ArmorConstants.CrLf);
      }
      buff.L("=");
      ComputeCrc(binaryData, TempBuff);
      buff.L(TempBuff.r());
      buff.L(ArmorConstants.CrLf);
      buff.L("-----END ");
      buff.L(GetArmorTitle(f));
      buff.L("-----");
      buff.L(ArmorConstants.CrLf);
    }
    
    /// <summary>
    /// Linear, case-sensitive search that returns the first matching index, or -1 for a null or
    /// empty name or when nothing matches.
    /// </summary>
    public int IndexOfHeader(String s) {
      if (ArmorUtil.IsNullOrEmpty(s)) return -1;
      int Idx = 0;
      for(;Idx < GetHeaderCount(); ++Idx) {
        if (s.Equals(GetHeaderName(Idx))) {
          return Idx;
        }
      }
      return -1;
    }
    
    public void SetProgressListener(IProgressListener e) {
      progressListener = e;
    }
    
    /// <summary>
    /// Starts a streaming read on s. A single byte is read first; if none arrives, or ArmorUtil.EC
    /// rejects it, the byte is kept in buffer and armorType 99 makes later reads raw. Otherwise
    /// lines are read and passed to ProcessLine through BEGIN and the headers, stopping once the
    /// body begins, so that ReadBytes then returns body data.
    /// </summary>
    public void ReadArmor(ContentStream s, bool headersOnly) {
      Reset();
      input = s;
      crc = 11994318;
      byte[] SrcBytes = new byte[1]; // the first byte decides whether the input is armored
	  int InpLen;
	  ByteBuffer2 FirstByte, buff;
	  int LineLen;
	  bool ret;
      try {
        InpLen = input.X(SrcBytes, 0, 1);
        // Empty input is an error (141) unless only headers were requested.
        ret = (headersOnly || (InpLen >= 1));
        if (!ret) {
          throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
        }
        ReportProgress(InpLen);
        if (!(InpLen >= 1 && ArmorUtil.EC((byte) (SrcBytes[0] & 255)))) {
          buffer[bufferedCount++] = (byte) (SrcBytes[0] & 255);
          armorType = 99;
          return;
        }
      } catch (System.IO.IOException e) {
        throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(e));
      }
      FirstByte = new ByteBuffer2(); 
      // The byte already consumed seeds the first line, so ReadLine appends the rest of that line
      // to it.
      FirstByte.X(SrcBytes, 1);
      buff = new ByteBuffer2();
      do {
        LineLen = ReadLine(FirstByte);
        // Running out of input before the body starts raises 101.
        ret = LineLen >= 0;
        if (!ret) {
          throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
        }
        ProcessLine(FirstByte, buff);
        FirstByte.j();
        buff.j();
        // States 2 to 4 mean the headers are done, so the remaining input is left for FillBuffer.
        ret = state == 2 || state == 3 || state == 4;
        if (ret) {
          break;
        }        
      }
      while(true);
    }
    
    /// <summary>
    /// Reads data bytes rather than clear text, by calling ReadBuffer with Multi false.
    /// </summary>
    public int ReadBytes(byte[] array, int Off) {
      return ReadBuffer(array, Off, false);
    }
    
    /// <summary>
    /// Fills array from index 0 with up to Off bytes and returns how many were stored, or -1 when
    /// not even the first byte is available; for example, with Off 10 and only 4 bytes left before
    /// the end, it returns 4. Multi true reads the clear-signed text of a type-6 block; false reads
    /// the data part.
    /// </summary>
    public int ReadBuffer(byte[] array, int Off, bool Multi) {
      int InpByte = ReadRawByte(Multi);
      bool ret = InpByte == -1;
      if (ret) {
        return InpByte;
      }
      array[0] = (byte) InpByte;
      InpByte = 1;
      // Off now counts the bytes still wanted after the first one.
      Off--;
      int Len = 0;
      while (Off > 0) {
        ret = (readPos < bufferedCount);
        if (!ret) {
          FillBuffer(Multi);
          ret = bufferedCount == 0;
          if (ret) return InpByte; // EOF
        }
        // Copies the smaller of what is still wanted and what is left in buffer, refilling
        // whenever buffer is used up.
        Len = Off < bufferedCount - readPos ? Off : bufferedCount - readPos;
        ArmorUtil.w(buffer, readPos, array, InpByte, Len);
        Off -= Len;
        readPos += Len;
        InpByte += Len;
      }
      return InpByte;
    }
    
    public int ReadByte() {
      return ReadRawByte(false);
    }
    
    /// <summary>
    /// Returns the next byte as a value from 0 to 255, refilling buffer through FillBuffer when it
    /// is used up, or -1 when the fill yields nothing.
    /// </summary>
    public int ReadRawByte(bool Multi) {
      int InpByte = -1;
      bool ret = readPos < bufferedCount;
      if (!ret) {
        FillBuffer(Multi);
        ret = bufferedCount == 0;
        if (ret) return InpByte; // EOF
      }
      InpByte = buffer[readPos++] & 255;
      return InpByte;
    }
    
    /// <summary>
    /// Begins streaming output to s. Positions and swap are cleared, the checksum is seeded, and,
    /// unless armorType is 99, the BEGIN line and headers are written at once. armorType must be
    /// set before this call because it picks the title and the starting state: type 6 starts in
    /// state 2 with only the Hash header, so text written with Multi comes before the signature,
    /// while other types start in state 3.
    /// </summary>
    public void StartWriting(ContentStream s) {
      output = s;
      swap.j();
      readPos = 0;
      bufferedCount = 0;
      linePos = 0;
      lineCount = 0;
      crc = 11994318;
      if (armorType == 99) return;
      state = armorType == 6 ? 2 : 3;
	  ByteBuffer2 Tmp = new ByteBuffer2();
      WriteHeader(armorType, Tmp, armorType == 6);
      WriteOutput(Tmp.m(), 0, Tmp.C());
    }
    
    /// <summary>
    /// Ends a streaming write. FlushBuffer(false) writes any pending text, emits the signature
    /// header if still in text mode, and encodes the remaining data. After that come the last
    /// partial output line held in swap, the '=' checksum of everything flushed, and the END line.
    /// A type-6 block ends as SIGNATURE because its trailing part is the signature; nothing is
    /// written for armorType 99.
    /// </summary>
    public void FinishWriting(bool headersOnly) {
      ByteBuffer2 C, M;
      bool ret = armorType == 99;
      if (ret) return;
      FlushBuffer(false);
      ret = swap.C() > 0;
      if (ret) {
        swap.L(ArmorConstants.CrLf);
        WriteOutput(swap.m(), 0, swap.C());
        swap.j();
      }
      C = new ByteBuffer2();
      M = new ByteBuffer2();
	  string Tmp = "";
      C.L("=");
      EncodeCrc(crc, M);
      C.L(M.r());
      C.L(ArmorConstants.CrLf);
      C.L("-----END ");
      Tmp = GetArmorTitle(armorType == 6 ? 5 : armorType);
      C.L(Tmp);
      C.L("-----");
      C.L(ArmorConstants.CrLf);
      WriteOutput(C.m(), 0, C.C());
      state = 5;
    }
    
    public void WriteBytes(byte[] array, int Len) {
      WriteBuffer(array, Len, false);
    }
    
    /// <summary>
    /// Queues Len bytes from array, putting clear text into lineBuffer when Multi is true and data
    /// into buffer otherwise, and runs FlushBuffer whenever the target is full. For instance, with
    /// 1572800 bytes queued and Len 100, 64 bytes are copied, the next pass flushes, and the last
    /// 36 follow. With armorType 99 the bytes skip buffering and go straight to output.
    /// </summary>
    public void WriteBuffer(byte[] array, int Len, bool Multi) {
      bool ret = armorType == 99;
      if (ret) {
        WriteOutput(array, 0, Len);
      } else {
        for (int i = 0; Len > 0; ) {
          ret = (Multi ? lineCount : bufferedCount) >= 1572864;
          if (ret) {
            FlushBuffer(Multi);
          }
          int n = ArmorUtil.MinInt(Len, 1572864 - (Multi ? lineCount : bufferedCount));
          ArmorUtil.w(array, i, Multi ? lineBuffer : buffer, Multi ? lineCount : bufferedCount, n);
          if (Multi) {
            lineCount += n;
          } else {
            bufferedCount += n;
          }
          i += n;
          Len -= n;
        }
      }
    }
    
    public void WriteByte(int InpByte) {
      AppendByte(InpByte, false);
    }
    
    /// <summary>
    /// Single-byte form of WriteBuffer with the same targets and the same full-buffer flush; for
    /// armorType 99 the byte goes directly to output.
    /// </summary>
    public void AppendByte(int InpByte, bool Multi) {
      bool ret = armorType == 99;
      if (ret) {
        WriteOutputByte(InpByte);
      } else {
        ret = (Multi ? lineCount : bufferedCount) >= 1572864;
        if (ret) {
          FlushBuffer(Multi);
        }
        ret = !Multi;
        if (ret) {
          buffer[bufferedCount++] = (byte) InpByte;
        } else {
          lineBuffer[lineCount++] = (byte) InpByte;
        }
      }
    }
    
    /// <summary>
    /// Encodes the data buffer only when it is full; a partly filled buffer stays queued until a
    /// later flush or FinishWriting. The output stream is then flushed, and I/O failures become
    /// error 116.
    /// </summary>
    public void Flush() {
      if (!(bufferedCount < 1572864)) {
        FlushBuffer(false);
      }
      try {
        output.IS();
      } catch (System.IO.IOException e) {
        ByteBuffer2 s = new ByteBuffer2();
        s.W("An I/O exception has occurred: ");
        s.L(PgpException.b(e));
        throw new PgpException(e, 116, s.r());
      }
    }
    
    /// <summary>
    /// Returns parsing and buffering state to its defaults: type 0, state 0, width 64, wrapping on,
    /// first-line flag set, and counters and crc at zero. input, output and progressListener are
    /// not touched. Because lineLength and wrapLines are reset here, ParseArmor and ReadArmor
    /// override an earlier SetWrapLines.
    /// </summary>
    private void Reset() {
      headerNames.r();
      headerValues.r();
      binaryData.j();
      hashLines.j();
      textLines.j();
      armorType = 0;
      state = 0;
      lineLength = 64;
      firstLine = true;
      wrapLines = true;
      swap.j();
      readPos = 0;
      bufferedCount = 0;
      linePos = 0;
      lineCount = 0;
      crc = 0;
    }
    
    /// <summary>
    /// Refills buffer for reading. Raw input (type 99) is read in pieces of at most 101 bytes. For
    /// armored input, leftovers in swap come first; then lines are read and passed to ProcessLine
    /// until buffer is full, END is reached, or the block switches to the part that the other Multi
    /// value reads. Data fills are then run through I.e() and added to the running crc, and any
    /// checksum line met during this fill is compared with that crc.
    /// </summary>
    private void FillBuffer(bool Multi) {
      readPos = 0;
      bufferedCount = 0;
      bool ret = armorType == 99;
      if (ret) {
        try {
          bufferedCount = input.X(buffer, 0, 101);
          ret = bufferedCount >= 0;
          if (!ret) bufferedCount = 0;
          ReportProgress(bufferedCount);
        } catch (System.IO.IOException e) {
          throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(e));
        }
        return;
      }
      ret = input == null;
      if (ret) {
        throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
      }
      // swap can hold more than a full buffer. In that case exactly one buffer's worth is moved
      // and swap.LW drops that many; otherwise all of swap is moved and it is cleared.
      ret = swap.C() < 1572864;
      if (!ret) {
        ArmorUtil.w(swap.m(), 0, buffer, bufferedCount, 1572864);
        this.bufferedCount += 1572864;
        swap.LW(this.bufferedCount);
      } else {
        ret = swap.C() > 0;
        if (ret) { // put left overs in the buffer
          ArmorUtil.w(swap.m(), 0, buffer, this.bufferedCount, swap.C());
          this.bufferedCount += swap.C();
          swap.j();
        }
      }
      ByteBuffer2 s = new ByteBuffer2();
      ByteBuffer2 Decoded = new ByteBuffer2();
      ByteBuffer2 buff = new ByteBuffer2();
      while (state != 5 && this.bufferedCount < 1572864)
      {
        // In text or data state the loop continues only if that state matches the caller: Multi
        // reads state-2 text, and otherwise state-3 data is read. When clear-signed text gives way
        // to its signature block, text reads stop here and data reads take over.
        ret = !(state == 3 || state == 2) || state == (Multi ? 2 : 3);
        if (!ret) {
          break; // the other part of the message starts here
        }
        s.j();
        Decoded.j();
        int InpLen = ReadLine(s);
        ret = InpLen >= 0;
        if (!ret) {
          // EOF is acceptable only once END has been seen; a truncated block raises 101.
          ret = state == 5;
          if (!ret) {
            throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
          }
          break;
        }
        ProcessLine(s, Decoded); // decode the line and insert the data
        ret = state == 3 || state == 2;
        if (ret) {
          // Decoded output beyond the room left in buffer goes to swap for the next fill, so
          // nothing is lost when buffer fills in the middle of a line.
          int len = 1572864 - this.bufferedCount;
          ret = Decoded.C() > len;
          if (ret) {
            swap.X(Decoded.LA(len), Decoded.C() - len);
          } else {
            len = Decoded.C();
          }
          ArmorUtil.w(Decoded.m(), 0, buffer, this.bufferedCount, len);
          this.bufferedCount += len;
        } else if(state == 4) { // CRC line
          buff.LP(Decoded);
        }
      } // while end
      
      // Only data fills feed the checksum. The result of I.e() replaces the buffer contents and
      // bufferedCount, and crc carries on from earlier fills.
      ret = !Multi && this.bufferedCount > 0;
      if (ret) { // do crc of data
        ByteBuffer2 I = new ByteBuffer2();
        I.X(buffer, this.bufferedCount);
        I.e();
        this.crc = Crc24(I, this.crc);
        ArmorUtil.w(I.m(), 0, buffer, 0, I.C());
        this.bufferedCount = I.C();
      }
      // The comparison runs only on the fill that met the checksum line, after that fill's own
      // data was added to crc; a mismatch raises 103.
      ret = buff.C() > 0;
      if (!ret) { return; }
      ByteBuffer2 CrcText = new ByteBuffer2();
      EncodeCrc(crc, CrcText);
      ret = buff.R(CrcText.r());
      if (!ret) {
        throw new PgpException(103, ArmorUtil.GetErrorMessage(103));
      }
    }
    
    /// <summary>
    /// Appends bytes to buff up to and including the next newline byte (10), refilling lineBuffer
    /// from input as needed, then applies ArmorUtil.Ei and returns buff.C(). At EOF a partial line
    /// is returned without Ei, and -1 means no bytes were found at all.
    /// </summary>
    private int ReadLine(ByteBuffer2 buff) {
      // this is very much like a ReadLine operation over the buffered input
      int ret = -1;
      while (true) {
        while (linePos < lineCount) { // loop over to see if we make a line
          buff.j(this.lineBuffer[linePos]);
          if (this.lineBuffer[linePos] == 10) break; // we have the line
          linePos++;
        }
        if (linePos < lineCount) {
          linePos++; // we found a line inside the buffer
          ArmorUtil.Ei(buff);
          return buff.C(); // return line
        }
        linePos = 0; // reset buffer
        // Each refill asks for a whole lineBuffer; a result of zero or less means EOF.
        lineCount = 1572864;
        try {
          lineCount = input.X(this.lineBuffer, 0, lineCount); // read up to buffer len
          ReportProgress(lineCount);
        } catch (System.IO.IOException e) {
          throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(e));
        }
        if (!(lineCount > 0)) { // we're at EOF
          if (buff.C() > 0) {
            ret = buff.C();
          }
          return ret;
        }
        // we're back at the loop beginning...
      }
    }
    
    /// <summary>
    /// Advances the parser state machine by one line, writing any payload of the line to out1 and
    /// storing headers along the way. Lines in state 2 are kept as they are; in every other state
    /// buff.b() is applied first. Error 101 marks malformed structure, 102 an unknown block title,
    /// and 104 either a non-Hash header or a non-signature block after clear text.
    /// </summary>
    private void ProcessLine(ByteBuffer2 buff, ByteBuffer2 out1) {
      bool ret;
      if (state != 2) {
        buff.b();
      }
      switch (state) {
        case 0: // start block
          // Blank lines before BEGIN are skipped.
          ret = buff.C() > 0; // is there anything to check at all?
          if (ret)
          {
            ret = buff.i("-----BEGIN ");
            if (!ret) throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
            buff.b(ArmorUtil.GetStringLength("-----BEGIN "));
            // Titles are tried in order from 0 to 6 and the first match wins; if none matches,
            // armorType ends at 7 and 102 is raised.
            for (armorType = 0; armorType < 7; armorType++)
            {
              if (buff.i(GetArmorTitle(armorType)))
              {
                // Both PART forms share one title; a positive buff.Lc("/") picks type 3, and
                // otherwise type 4 is used.
                ret = armorType == 3 || armorType == 4;
                if (ret)
                {
                  // this is really a part of something else
                  armorType = buff.Lc("/") > 0 ? 3 : 4;
                }
                break;
              }
            }
            ret = armorType < 7;
            if (!ret) throw new PgpException(102, ArmorUtil.GetErrorMessage(102));
            state = 1; // headers now
          }
          break;
        case 1: // headers
          ret = buff.C() > 0; // is there anything to check at all?
          // A blank line ends the headers; signed messages go on to clear text, and all other
          // types go on to armored data.
          if (!ret)
          {
            state = armorType == 6 ? 2 : 3; // switch to data reader...
          } else {
            // The name is everything before the first ': ' and the value is everything after it; a
            // header line without ': ' raises 101.
            int Idx = buff.Lc(": ");
            ret = Idx >= 0;
            if (!ret) throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
            ByteBuffer2 H = new ByteBuffer2();
            ByteBuffer2 V = new ByteBuffer2();
            H.S(buff.r(), Idx);
            V.W(buff.Lk(Idx + 2));
            // Inside a signed message only Hash headers are allowed, and their values collect in
            // hashLines separated by commas, so values A and then B give 'A,B'.
            ret = armorType == 6;
            if (ret) // additional headers for text mode
            {
              ret = H.R("Hash");
              if (!ret) throw new PgpException(104, ArmorUtil.GetErrorMessage(104));
              ret = hashLines.C() > 0; // not first?
              if (ret) hashLines.L(",");
              hashLines.L(V.r());             
            } else {
              // A repeated header name has its new value appended directly to the stored one with
              // no separator; a new name goes to index GetHeaderCount().
              int id = IndexOfHeader(H.r()); // find the key
              ret = id >= 0;
              if (ret) {
                ByteBuffer2 Tmp = new ByteBuffer2();
                Tmp.W(GetHeaderValue(id));
                Tmp.L(V.r());  // Tmp = old value + new value
                V.W(Tmp.r());     // Value = old value + new value
              } else {
                id = GetHeaderCount(); // make a new key
                RemoveHeader(id + 1);
             }
              SetHeaderName(id, H.r()); // store the key
              SetHeaderValue(id, V.r());
            }
          }
          break;
        case 2: // data pre-load
          ret = armorType == 6; // this mode is just for text
          if (!ret) throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
          // A BEGIN line inside the clear text must open the signature; the block type becomes 5
          // and headers are read again.
          ret = !buff.i("-----BEGIN ");
          if (!ret) // another message in this file
          {
            buff.b(ArmorUtil.GetStringLength("-----BEGIN "));
            ret = buff.i(GetArmorTitle(5));
            if (!ret) throw new PgpException(104, ArmorUtil.GetErrorMessage(104)); // only a signature is allowed
            armorType = 5; // we want a signature
            state = 1; // to headers again
          }
          else {
            // A leading '- ' is the dash escape added by EscapeLine, and it is stripped here.
            ret = !buff.i("- ");
            if (!ret)
            {
              buff.b(ArmorUtil.GetStringLength("- "));
            }
            // CrLf is placed before each line except the first, so two text lines 'a' and 'b' come
            // out as 'a', CrLf, 'b', with no trailing break.
            ret = !firstLine; // do we attach CRLF?
            if (!ret)
            {
              firstLine = false;
            }
            else
            {
              out1.L(ArmorConstants.CrLf); // attach from the last line
            }
            out1.k(buff.m(), buff.C());
          }
          break;
        case 3:
          // A line that starts with '=' and whose buff.C() is 5 is the checksum line, and the four
          // units after '=' go to out1. Any other line is data, blank lines included.
          ret = buff.i("=") && buff.C() == 5;
          if (ret)
          {
            out1.k(buff.LA(1), 4); // CRC line
            state = 4;
          }
          else
          {
            out1.k(buff.m(), buff.C()); // simply append the line to the inner buffer
          }
          break;
        case 4: // last data byte
          // Blank lines between the checksum and END are skipped, and the END title must match
          // armorType.
          ret = buff.C() > 0; // got something?
          if (ret)
          {
            ret = buff.i("-----END ");
            if (!ret) throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
            buff.b(ArmorUtil.GetStringLength("-----END "));
            ret = buff.i(GetArmorTitle(armorType));
            if (!ret) throw new PgpException(101, ArmorUtil.GetErrorMessage(101));
            state = 5; // that should be the end...
            // If clear text was seen earlier, the block is reported as type 6 rather than the
            // signature's type 5.
            ret = firstLine;
            if (!ret) {
              armorType = 6; // signed message
            }
          }
          break;
      }
    }
   
    /// <summary>
    /// Writes the BEGIN line for Type, then either only the Hash header (HashOnly, used for the
    /// clear text of a signed message) or every stored header, and finally a closing blank line. A
    /// CrLf is added after a header only when the text does not already end in '\n'.
    /// </summary>
    private void WriteHeader(int Type, ByteBuffer2 out1, bool HashOnly) {
      out1.L("-----BEGIN ");
      out1.L(GetArmorTitle(Type));
      out1.L("-----");
      out1.L(ArmorConstants.CrLf);
      bool ret;
	  ByteBuffer2 K, R;
	  int i;
      ret = HashOnly;
      if (ret)
      {	  
        ret = hashLines.C() > 0;
        if (ret)
        {
          out1.L("Hash");
          out1.L(": ");
          out1.L(hashLines.r());
          ret = out1.Lv(out1.C() - 1) != '\n';
          if (ret)
          {
            out1.L(ArmorConstants.CrLf);
          }
        }
      }
      else
      {
        for (i = 0; i < GetHeaderCount(); i++)
        {
          K = new ByteBuffer2();
          R = new ByteBuffer2();
          K.W(GetHeaderName(i));
          R.W(GetHeaderValue(i));
          // long header lines are only split when wrapping is enabled
          while (wrapLines && (R.C() + K.C() + ArmorUtil.GetStringLength(": ") > lineLength)) {
            out1.L(K.r());
            out1.L(": ");
            // Each wrapped line repeats the name and carries lineLength minus the width of the
            // name and ': '. With lineLength 64 and a name that takes 9 together with ': ', a
            // 120-unit value goes out as 55, 55 and 10.
            out1.L(R.r(), lineLength - K.C() - ArmorUtil.GetStringLength(": ")); // add just a part
            ret = out1.Lv(out1.C() - 1) != '\n';
            if (ret)
            {
              out1.L(ArmorConstants.CrLf);
            };
            R.b(lineLength - K.C() - ArmorUtil.GetStringLength(": ")); // remove the text just printed
          }
          out1.L(K.r());
          out1.L(": ");
          out1.L(R.r());
          ret = out1.Lv(out1.C() - 1) != '\n';
          if (ret)
          {
            out1.L(ArmorConstants.CrLf);
          };
        } // for end
      } // if else end
      out1.L(ArmorConstants.CrLf);
    }
    
    /// <summary>
    /// I/O failures while writing become error 116 with the exception text appended.
    /// </summary>
    private void WriteOutput(byte[] p0, int Off, int Len) {
      try {
        output.B(p0, Off, Len);
      } catch (System.IO.IOException e) {
        ByteBuffer2 s = new ByteBuffer2();
        s.W("An I/O exception has occurred: ");
        s.L(PgpException.b(e));
        throw new PgpException(e, 116, s.r());
      }        
    }
    
    private void WriteOutputByte(int InpByte) {
      try {
        output.Il(InpByte);
      } catch (System.IO.IOException e) {
        ByteBuffer2 s = new ByteBuffer2();
        s.W("An I/O exception has occurred: ");
        s.L(PgpException.b(e));
        throw new PgpException(e, 116, s.r());
      }        
    }
    
    /// <summary>
    /// Writes out what WriteBuffer queued. Staged clear text is split at newline bytes and each
    /// line is dash-escaped; a trailing partial line is kept in swap when Multi is true, or written
    /// with a line end otherwise. A non-Multi call in state 2 then closes the text with the
    /// SIGNATURE header and moves to state 3. Finally, queued data bytes update crc, are passed
    /// through StringUtil.L into swap, and swap is written out in lines of lineLength.
    /// </summary>
    private void FlushBuffer(bool Multi) {
      ByteBuffer2 Line;
      int Lm;
      int Len;
      byte[] Buff2;
      bool ret = lineCount > 0;
      if (ret) {
        Line = new ByteBuffer2();
        // A partial text line left in swap by the previous Multi flush is continued here.
        Line.LP(this.swap);
        this.swap.j(); // reset swap buffer
        Lm = 0;
        while (Lm < lineCount) {
          Line.j(lineBuffer[Lm]);
          ret = lineBuffer[Lm] == 10;
          if (ret) {
            EscapeLine(Line);
            WriteOutput(Line.m(), 0, Line.C());
            Line.j();
          }
          Lm++;
        }        
        lineCount = 0;
        ret = Line.C() > 0;
        if (ret) { // there's something left
          ret = Multi;
          if (ret) { // back to swap buffer
            this.swap.LP(Line);
          } else { // write it all to the output
            EscapeLine(Line);
            WriteOutput(Line.m(), 0, Line.C());
          }
        } else { // no left over, just EOL   
          // With no partial line left, a non-Multi flush still writes one CrLf.
          ret = !Multi;
          if (ret) {
            WriteOutput(ArmorConstants.CrLfBytes, 0, 2);
          }
        }
      }
      // The switch to the signature comes only after all text is written, because the signature
      // header must follow the text.
      ret = Multi || state != 2;
      if (!ret) {
        ByteBuffer2 Tmp = new ByteBuffer2(); // terminating part?
        WriteHeader(5, Tmp, false);
        WriteOutput(Tmp.m(), 0, Tmp.C());
        state = 3; // write data from now on
      }
      // now format the buffer
      ret = bufferedCount <= 0;
      if (!ret) { // do CRC now
        crc = UpdateCrc(buffer, bufferedCount, crc);
        swap.P(StringUtil.L(buffer, 0, bufferedCount, false));
        bufferedCount = 0;
        Lm = 0;
        Len = swap.C();
        Buff2 = swap.m();
        // Only whole lines are written. With Len 150 and lineLength 64, two lines go out, Lm ends
        // at 128, and swap.LW(128) keeps the other 22 units for the next flush or for
        // FinishWriting.
        while (Len >= lineLength) {
          WriteOutput(Buff2, Lm, lineLength); // base64 data
          WriteOutput(ArmorConstants.CrLfBytes, 0, 2); // EOL
          Lm += lineLength;
          Len -= lineLength;
        }
        swap.LW(Lm);
      }
    }
    
    /// <summary>
    /// Runs ArmorUtil.Ei on buff, adds the dash escape where needed, and always appends CrLf, so
    /// the result is one complete output line.
    /// </summary>
    private void EscapeLine(ByteBuffer2 buff) {
      ArmorUtil.Ei(buff);
      bool ret = buff.i("-");
      if (ret) { // If a line begins with a dash ('-', decimal 45), it is escaped with the sequence "- " (dash followed by a space).
        ByteBuffer2 Tmp = new ByteBuffer2();
        Tmp.W("- ");
        Tmp.L(buff.r()); // prepend "- "
        buff.W(Tmp.r());
      }
      buff.L(ArmorConstants.CrLf);
    }
    
    /// <summary>
    /// Passes the count of bytes from a single read to the listener, if one is set; the value is
    /// per read, not a running total.
    /// </summary>
    private void ReportProgress(long Offs) {
      if (progressListener != null) {
        progressListener.BV(Offs);
      }
    }
    
    /// <summary>
    /// Maps armorType to the text placed between BEGIN or END and the closing dashes; unknown
    /// values, including 99, give an empty string.
    /// </summary>
    private static String GetArmorTitle(int Type) {
      switch (Type) {
        case 0:
          return "PGP MESSAGE";
        case 1:
          return "PGP PUBLIC KEY BLOCK";
        case 2:
          return "PGP PRIVATE KEY BLOCK";
        case 3:
        case 4:
          return "PGP MESSAGE, PART "; // it's PART + number
        case 5:
          return "PGP SIGNATURE";
        case 6:
          return "PGP SIGNED MESSAGE";
      }
      return "";
    }
    
    private static int Crc24(ByteBuffer2 inp, int CRC) { /* takes a chunk of data and treat it as part of CRC-24 */
      return UpdateCrc(inp.m(), inp.C(), CRC);
    }
    
    /// <summary>
    /// Table-driven update: for each byte, the state is shifted left by 8 and XORed with the
    /// ArmorUtil.H entry chosen by bits 16 to 23 of the state XORed with that byte. Bits above 24
    /// are not cleared here; EncodeCrc masks them off. A Len of zero or less returns crc unchanged.
    /// </summary>
    private static int UpdateCrc(byte[] buff, int Len, int crc) {	  
      int l = crc;
      if (!(Len > 0))  return l;
      for(int i = 0; i < Len;)
      {
        l = ((l << 8) ^ (ArmorUtil.H[((l >> 16) ^ buff[i++]) & 255]));
      }
      return l;
    }
    
    private static void EncodeCrc(int CRC, ByteBuffer2 out1) { // 24 bits to base64 (printable characters)
      CRC = CRC & 16777215; // cut off the upper byte
      ByteBuffer2 Tmp = new ByteBuffer2();
      ArmorUtil.n(Tmp, (long)CRC, 3);
      // out1 is cleared first, so afterwards it holds only this checksum.
      out1.j();
      out1.R(Tmp.m(), 3);
    }
    
    /// <summary>
    /// Starts from the same seed that ReadArmor and StartWriting store in crc, so one-shot and
    /// streaming checksums follow one rule.
    /// </summary>
    private static void ComputeCrc(ByteBuffer2 data, ByteBuffer2 out1) { /* makes a base64 representation of the 24-bit
CRC value of the data */
      EncodeCrc(Crc24(data, 11994318), out1);
    }
    
    /// <summary>
    /// One-call helper that wraps Len bytes of data as a block of the given Type into ciphertext,
    /// using a fresh instance that carries the default headers from the constructor.
    /// </summary>
    public static void EncodeArmor(ByteBuffer2 ciphertext, byte[] data, int Len, int Type) {
      ArmorStream f = new ArmorStream();
      f.SetBinaryData(data, Len);
      f.SetArmorType(Type);
      f.WriteArmor(ciphertext);
    }
  } }
