' The tests and the batch program reach Friend members (GenerateAssemblyInfo is off, so the
' vbproj's InternalsVisibleTo items write nothing).
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Dorveren.Tests")>
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("DorverenBatch")>
