/*
 * Keeps a position value either in a local field or in an attached buffer, eight units past the
 * cursor's offset, and steps that offset in 12-unit records.
 */
namespace PgpPackets
{
    internal sealed class RecordCursor : CursorBase
    {
        private long localPosition;
        
        public RecordCursor(RecordBuffer buffer, int offset) : base(buffer, offset) {
        }
        
        public RecordCursor() {
        }

        public long GetPosition() {
            if (blq == null)
            {
                return localPosition; //no buffer attached, return the locally kept value.
            }
            return blq.r(blr + 8);
        }

        /// <summary>
        /// With no buffer attached, the value goes to the local field, so GetPosition later returns
        /// it.
        /// </summary>
        public void SetPosition(long value) {
            if (blq == null)
            {
                localPosition = value;
            }
            else
            {
                blq.C(blr + 8, value);
            }
        }
        public static BlockCursor CreateBlockCursor(RecordCursor cursor)
        {
            // The block cursor gets this cursor's buffer and current offset.
            return new BlockCursor(cursor.blq, cursor.blr);
        }
       
        public int AdvanceRecords(int count)
        {
            // Each record is 12 units, so a count of 3 moves the offset 36 forward.
            blr += count * 12;
            return blr;
        }
    }
}
