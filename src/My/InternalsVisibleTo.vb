Imports System.Runtime.CompilerServices

' The unit tests in tests/ call the Friend members of this assembly.
<Assembly: InternalsVisibleTo("SSPR.Tests")>
