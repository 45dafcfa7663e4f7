' The tests reach the updater's start (UpdaterStart is Friend).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelneRexUpdater.Tests")>
