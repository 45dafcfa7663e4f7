' The tests reach the client's Friend parts (offline builder, validation client, manifest checks).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("KeyCabinet.Tests")>
