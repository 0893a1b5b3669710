' Stand-in build only (stubs/): lets the tests reach the ABDriver module, to check its frame
' rules directly and to move the demo clock.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ABComNet.Tests")>
