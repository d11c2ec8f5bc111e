using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("VelvoTix.CommonClasses.Tests")]
