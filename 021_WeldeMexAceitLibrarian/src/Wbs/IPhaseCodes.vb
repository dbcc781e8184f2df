' Exposes phase codes as a string collection, which CerBase writes out space-delimited.
Option Strict On
Option Explicit On

Namespace Wbs
Public Interface IPhaseCodes
  ReadOnly Property Values() As System.Collections.Specialized.StringCollection
End Interface
End Namespace
