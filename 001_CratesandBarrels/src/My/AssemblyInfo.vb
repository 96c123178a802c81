Imports System.Reflection
Imports System.Runtime.InteropServices

' The splash screen and the About box show the title and the major and minor version.
<Assembly: AssemblyTitle("Crates and Barrels")>
<Assembly: AssemblyCompany("Crates and Barrels")>
<Assembly: AssemblyProduct("Crates and Barrels")>
<Assembly: AssemblyCopyright("Copyright 2009")>
<Assembly: ComVisible(False)>

<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>

' The tests in tests/ reach the program's Friend classes.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Tests")>
