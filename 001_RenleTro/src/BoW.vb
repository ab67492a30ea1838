' Three keyboard types; the attributes give designers their description and category.
Imports System.ComponentModel
<Description("Type of keyboard to use"), Category("Keyboard Type")> _
Public Enum BoW
    Standard
    Alphabetical
    Kids
End Enum
