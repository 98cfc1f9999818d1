' Integer-backed kinds classifying items and the targets their shortcuts point to.
Namespace RalmeLix
Public Enum ItemKind As Integer
    Program = 0
    Eplan = 1
    Shortcut = 2
    Folder = 3
    Script = 4
End Enum

Public Enum ShortcutKind As Integer
    FileOrProgram = 0
    Folder = 1
    WebLink = 2
End Enum
End Namespace
