' Declares an empty GTIN14 class in the GS1 namespace, with no members.
Namespace GS1

Public Class GTIN14
End Class

End Namespace
