Namespace _Comunes
End Namespace
