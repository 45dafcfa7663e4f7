' The part's tests reach its Friend classes (tests/BelneRex.Tests).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelneRex.Tests")>
