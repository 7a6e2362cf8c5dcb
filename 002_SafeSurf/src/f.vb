' SafeSurf's main window. The browsing this window was made for is not in these files.
Module f
    Public WithEvents cf As New Form
End Module
