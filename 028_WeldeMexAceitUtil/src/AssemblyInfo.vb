Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("Aceit.Util")> 
<Assembly: AssemblyDescription("Aceit Utility Library")> 

' The following GUID is for the ID of the typelib if this project is exposed to COM.
<Assembly: Guid("8e694b06-2abf-45d4-b054-caf2072f5186")> 

<Assembly: AssemblyVersion("7.5.45.0")> 
<Assembly: AssemblyFileVersion("7.5.45.0")> 
