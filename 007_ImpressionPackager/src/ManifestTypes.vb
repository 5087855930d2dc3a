''' <summary>
''' Two manifest kinds stored as integers: standard is 0, unified is 1.
''' </summary>
Public Enum ManifestTypes As Integer
    standard = 0
    unified = 1
End Enum
