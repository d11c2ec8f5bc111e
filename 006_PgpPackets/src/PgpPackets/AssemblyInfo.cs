// The engine classes are internal; the tests drive the jobs through them.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("PgpPackets.Tests")]
