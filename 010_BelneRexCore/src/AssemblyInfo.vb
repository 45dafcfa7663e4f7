' The tests of the output program (tests/BelneRexCore.Tests) reach its Friend classes.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelneRexCore.Tests")>
