<Assembly: System.Reflection.AssemblyTitle("fenrodex")>
<Assembly: System.Reflection.AssemblyDescription("Code generation and a Code Explorer for the Visual Basic 6 IDE")>
<Assembly: System.Reflection.AssemblyProduct("fenrodex")>
<Assembly: System.Reflection.AssemblyCopyright("Copyright © fenrodex")>
<Assembly: System.Reflection.AssemblyVersion("1.0.0.0")>
<Assembly: System.Reflection.AssemblyFileVersion("1.0.0.0")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("fenrodex.Tests")>
