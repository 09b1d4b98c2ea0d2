Namespace My
End Namespace
