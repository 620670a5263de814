' The program's globals (Module1) are Friend; its tests set and read them, and the e-invoice writer
' (eRacuniComm) reads kGlavna.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Baza.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("eRacuniComm")>
