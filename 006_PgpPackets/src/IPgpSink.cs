/// <summary>
/// Declares the calls PgpStreamForwarder takes and forwards: settings, byte-range writes, entry
/// commits, closing and reset.
/// </summary>
internal interface IPgpSink {
	void SetArmor(bool b);
	void SetCompression(bool b);
	void Close();
	void Commit(ZipEntry b);
    void Write(byte[] b, int _in, int _out);
    void SetBufferSize(int b);
    void SetLimit(int b);
    void Close2();
    void Reset();
    void SetUserId(string b);
	void SetKeyId(long b);
}
