Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("fenrodex")>
<Assembly: AssemblyDescription("Code generation and a Code Explorer for the Visual Basic 6 IDE")>
<Assembly: AssemblyProduct("fenrodex")>
<Assembly: AssemblyCopyright("Copyright © fenrodex")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
<Assembly: InternalsVisibleTo("fenrodex.Tests")>
