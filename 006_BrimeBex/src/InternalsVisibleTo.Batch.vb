<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Batch.Tests")>
