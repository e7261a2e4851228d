Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("WelmeVo Bridge USB")>
<Assembly: AssemblyDescription("Bridge between point-of-sale software and payment terminals")>
<Assembly: AssemblyProduct("WelmeVo Bridge USB")>
<Assembly: ComVisible(False)>

' The launcher and ObtenerVersionActual read the last three parts of the four-part file version
' (1.1.0.0 gives "010000").
<Assembly: AssemblyVersion("1.1.0.0")>
<Assembly: AssemblyFileVersion("1.1.0.0")>
