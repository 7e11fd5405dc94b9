using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("CSTests")]
