' The program's globals (Module1) are Friend; its tests set and read them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Baza.Tests")>
