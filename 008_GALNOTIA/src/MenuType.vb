''' <summary>
''' Menu placements Menu, Toolbar and Navbar; Menu is zero.
''' </summary>
Public Enum MenuType
    Menu
    Toolbar
    Navbar
End Enum
