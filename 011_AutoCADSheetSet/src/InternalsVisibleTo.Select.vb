<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Select.Tests")>
