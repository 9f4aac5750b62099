Imports System.Reflection

<Assembly: AssemblyVersion("2.0.2.0")>
