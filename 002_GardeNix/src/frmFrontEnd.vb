''' <summary>
''' Declares the frmFrontEnd class, which adds no members of its own.
''' </summary>
Public Class frmFrontEnd

End Class
