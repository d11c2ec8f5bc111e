/*
 * Accepts a file whose name ends with ".queued", using the case-sensitive, culture-aware
 * string.EndsWith match.
 */
using System;
namespace PgpPackets
{
    sealed class QueuedFileFilter : FileFilterBase
    {
        public bool IsQueuedFile(FileHandle file, string fileName)
        {
            return fileName.EndsWith(".queued");
        }
    }
}
