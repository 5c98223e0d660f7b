' Shares the component name "Go" and two module-wide integer counters starting at zero.
Imports cyrevan.script.go
Namespace Global.cyrevan
Module modPPP
  Public Const component_name As String = "Go"

  Public method_callstacks As Integer = 0
  Public cost_min As Integer = 0
End Module
End Namespace
