Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

' Title names the console (window titles, registry section); AppLaunchSignal names its pipe after the Guid.
<Assembly: AssemblyTitle("VIP Status Monitor")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: Guid("fe28e6ca-befa-462b-b357-4ec0c731e485")>
' The tests reach the console's Friend classes (proxy, state manager).
<Assembly: InternalsVisibleTo("StatusMonitor.Tests")>
