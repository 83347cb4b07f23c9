' Sostituto dell'interfaccia INT__SCRIPT del framework: lo script che Init riceve (i chiamanti passano Nothing).
Public Interface INT__SCRIPT
End Interface
