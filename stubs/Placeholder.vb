Namespace ccs.Delay
End Namespace
